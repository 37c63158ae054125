Public Enum UpdateStatus
    Newer
    UpToDate
    Failed
End Enum

''' <summary>
''' No member has the value 0, so an unassigned field of this type holds an unnamed value.
''' </summary>
Public Enum EngineSyncConfidence
    Medium = 1
    High = 2
End Enum

Public Enum OcrMode
    Plain
    Locate
    Tracked
    Speed
End Enum

''' <summary>The Sync Assistant's steps, in the order of frmSyncAssistant's StepNames.</summary>
Public Enum AssistStep
    Session = 0
    FindLine = 1
    LinePosition = 2
End Enum

''' <summary>What EngineStopSync.FindAsync found: the offset and how far it can be trusted.</summary>
Public Class EngineSyncResult
    Public Property OffsetSeconds As Double
    Public Property Confidence As EngineSyncConfidence
    Public Property ErrorHz As Double
    Public Property MatchedPoints As Integer
    Public Property SessionStopSeconds As Double
    Public Property VideoStopSeconds As Double
End Class

Public Enum OverlayAnchor
    TopLeft
    TopCenter
    TopRight
    BottomLeft
    BottomCenter
    BottomRight
    Custom
End Enum

Public Enum OverlayLayout
    Clean
    MyChron5
    Motec
    Strip
    Column
End Enum
