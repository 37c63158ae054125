Partial Class LapTickStrip
    Inherits Control

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            tip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
