''' <summary>
''' Plain data holder pairing a time with a speed, both as Double values.
''' </summary>
Public Class LineCrossing

    Public Property Time As Double

    Public Property Speed As Double

End Class
