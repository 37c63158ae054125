''' <summary>
''' Plain data holders for one loaded session: SessionInfo keeps its text details, start time and
''' duration, and owns a list of LapInfo entries, each giving a lap's index, start and length in
''' seconds.
''' </summary>
Public Class LapInfo
    Public Property Index As Integer
    Public Property StartSeconds As Double
    Public Property DurationSeconds As Double
End Class
Public Class SessionInfo
    ''' <summary>
    ''' Text details default to empty strings rather than Nothing.
    ''' </summary>
    Public Property SourcePath As String = ""
    Public Property SourceKind As String = ""
    Public Property Track As String = ""
    Public Property Vehicle As String = ""
    Public Property Racer As String = ""
    Public Property Championship As String = ""
    Public Property SessionType As String = ""
    Public Property StartTime As DateTime
    Public Property StartTimeHasSeconds As Boolean
    Public Property DurationSeconds As Double
    Public Property Laps As New List(Of LapInfo)
    Public Property Crossings As New List(Of Double)
End Class
