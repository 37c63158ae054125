''' <summary>A channel available in a session, as listed by
''' <see cref="XrkReader.ListChannels"/>.</summary>
Public Class ChannelInfo
    Public Property Name As String = ""
    Public Property Units As String = ""
    Public Property SampleCount As Integer

    ''' <summary>True when this channel is a GPS channel.</summary>
    Public Property IsGps As Boolean

    Public Overrides Function ToString() As String

        ' Blank units give the bare name. Otherwise the trimmed units go in brackets, for example
        ' "Speed [km/h]".
        Return If(String.IsNullOrWhiteSpace(Units), Name, $"{Name} [{Units.Trim()}]")
    End Function
End Class

''' <summary>One extra channel's series, named for use as a file column header in the
''' refined import file.</summary>
Public Class ExtraSeries
    Public Property Name As String = ""
    Public Property Units As String = ""
    ''' <summary>
    ''' Defaults to an empty array, never Nothing, until values are assigned.
    ''' </summary>
    Public Property Values As Double() = Array.Empty(Of Double)()
End Class
