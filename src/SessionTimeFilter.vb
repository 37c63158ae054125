''' <summary>
''' Decides whether a raw OCR clock reading should drive session-matching.
''' A reading is accepted straight away when it is confident and keeps the
''' digit count of the last accepted reading. Otherwise it is held as pending,
''' and is accepted only when the next reading lands within the confirm
''' tolerance of it - until then the caller treats it as no vote and
''' re-samples soon to confirm it.
''' </summary>
Public Class SessionTimeFilter
    ''' <summary>Confidence gate / confirm tolerance.</summary>
    Public Property MinConfidence As Single = 0.5F
    Public Property ConfirmToleranceMs As Long = 2000

    Private lastAcceptedMs As Long? = Nothing
    Private pendingMs As Long? = Nothing

    Public Sub Reset()
        lastAcceptedMs = Nothing
        pendingMs = Nothing
    End Sub

    ''' <summary>Classifies one reading, mutating the filter's state accordingly
    ''' (accepted readings become the reference; unconfirmed readings stay
    ''' pending so the corroborating re-sample can confirm them).</summary>
    Public Function Evaluate(readingMs As Long, confidence As Single) As ReadingDecision
        ' The fast path needs an earlier accepted reading, confidence of at least MinConfidence
        ' and the same digit count, so the first reading always needs confirmation.
        If Not (lastAcceptedMs Is Nothing OrElse confidence < MinConfidence OrElse
                DigitCount(readingMs) <> DigitCount(lastAcceptedMs.Value)) Then
            lastAcceptedMs = readingMs
            pendingMs = Nothing
            Return ReadingDecision.Accept
        End If

        ' Confirmation ignores confidence and digit count: with 61000 pending, 62500 is accepted
        ' under the default 2000 tolerance.
        If pendingMs IsNot Nothing AndAlso Math.Abs(readingMs - pendingMs.Value) <= ConfirmToleranceMs Then
            lastAcceptedMs = readingMs
            pendingMs = Nothing
            Return ReadingDecision.Accept
        End If

        ' A new unconfirmed reading replaces the old pending one.
        pendingMs = readingMs
        Return ReadingDecision.NeedsConfirmation
    End Function

    Private Shared Function DigitCount(ms As Long) As Integer
        ' 9999 has four digits and 10000 five, so crossing a power of ten forces confirmation.
        Return Math.Abs(ms).ToString().Length
    End Function
End Class
