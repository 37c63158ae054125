''' <summary>
''' Plain holder for one cursor reading: a found flag, a latitude and longitude, a session time and
''' on-screen rows details.
''' </summary>
Public Class Rs3CursorReading

    Public Property Found As Boolean
    Public Property Lat As Double
    Public Property Lon As Double
    Public Property FromLatLon As Boolean
    Public Property SessionTime As Double
    Public Property RowsSeen As Boolean
    ''' <summary>
    ''' Until something sets it, this is the largest Double, so any measured gap compares smaller.
    ''' </summary>
    Public Property DistanceToPath As Double = Double.MaxValue   ' gap from the on-screen path
    Public Property RowsBounds As Rectangle = Rectangle.Empty

End Class
