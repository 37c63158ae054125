''' <summary>Per-reading trust levels used by the OCR verification system.</summary>
Public Enum ReadingDecision
    ''' <summary>OCR succeeded with all required fields present and parseable.</summary>
    Accept
    ''' <summary>OCR result was ambiguous or partial — user confirmation required.</summary>
    NeedsConfirmation
End Enum

''' <summary>Named session fields read from RS3.</summary>
Public Enum Rs3Field
    [Date] = 0
    Racer = 1
    Vehicle = 2
    Championship = 3
    Track = 4
    SessionType = 5
    ''' <summary>
    ''' Values 6 to 8 are skipped, so casting those integers to Rs3Field gives an unnamed value.
    ''' </summary>
    LoggedFileName = 9
End Enum
