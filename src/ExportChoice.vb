''' <summary>
''' What one export run produces: the clip (start and length), a tag for the file name,
''' the output width, whether the overlay is on it, and the fast-copy option.
''' </summary>
Public Class ExportChoice
    ''' <summary>
    ''' Times are in seconds.
    ''' </summary>
    Public Property StartSeconds As Double
    Public Property DurationSeconds As Double
    ''' <summary>
    ''' FileTag defaults to "" rather than Nothing.
    ''' </summary>
    Public Property FileTag As String = ""
    Public Property OutputWidth As Integer
    Public Property IncludeOverlay As Boolean
    Public Property FastCopy As Boolean
End Class
