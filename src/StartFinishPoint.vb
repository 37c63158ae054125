''' <summary>
''' Plain record of one saved line: track name, position, heading and save time.
''' </summary>
Public Class StartFinishPoint

    Public Property Track As String = ""

    Public Property Lat As Double

    Public Property Lon As Double

    Public Property Heading As Double

    Public Property SavedAt As DateTime

End Class
