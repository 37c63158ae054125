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
End Enum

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
