''' <summary>
''' Holds video-to-telemetry sync data: an offset in seconds, telemetry and session file paths,
''' reference choices and nullable start times.
''' </summary>
Public Class VideoSyncData
    Public Property OffsetSeconds As Double
    Public Property TelemetryCsvPath As String
    Public Property SessionFilePath As String
    Public Property SessionStart As DateTime?

    Public Property ReferenceMode As Integer
    Public Property ReferenceSessionFile As String
    Public Property ReferenceLapNumber As Integer
    Public Property RecordingStart As DateTime?
End Class
