''' <summary>A dialog over a picture of Race Studio's window where the user drags the capture region.</summary>
Public Class RegionSelector
    Inherits Form

    Public Property SelectedRegion As Rectangle

    Public Sub New(windowBounds As Rectangle)
        Throw New NotImplementedException("RegionSelector: issue 6")
    End Sub
End Class
