''' <summary>
''' Holds a SessionInfo together with a time difference and a count of name matches.
''' </summary>
Public Class SessionMatch
    Public Property Info As SessionInfo
    Public Property TimeDifference As TimeSpan
    Public Property NameMatches As Integer
End Class
