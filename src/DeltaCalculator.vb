''' <summary>Works out the delta trace against the reference lap chosen in frmReferenceLap.</summary>
Public NotInheritable Class DeltaCalculator

    ''' <summary>
    ''' mode uses frmReferenceLap.Mode's codes: 0 the session's fastest lap, 1 lap lapNumber of
    ''' this session, 2 lap lapNumber of refSession, 3 progressive. Nothing when no usable
    ''' reference exists.
    ''' </summary>
    Public Shared Function CalculateDelta(data As TelemetryData, mode As Integer, lapNumber As Integer,
                                          refSession As TelemetryData) As DeltaTrace
        If mode = 3 Then Return DeltaTrace.ComputeProgressive(data)
        Dim reference As ReferenceLap = Nothing
        If mode = 1 Then
            reference = ReferenceLap.FromLap(data, lapNumber, $"LAP {lapNumber}", $"Lap {lapNumber} of this session")
        ElseIf mode = 2 Then
            ' A missing reference session (its file is gone) gives Nothing here.
            reference = ReferenceLap.FromLap(refSession, lapNumber, $"REF LAP {lapNumber}", $"Lap {lapNumber} of {refSession?.Track}")
        End If
        ' As the dialog does, a choice that can't be used falls back to the fastest lap.
        If reference Is Nothing Then
            Dim fastest As Integer = ReferenceLap.FindFastestLap(data)
            reference = ReferenceLap.FromLap(data, fastest, "BEST", $"Fastest lap: lap {fastest}")
        End If
        Return DeltaTrace.Compute(data, reference)
    End Function
End Class
