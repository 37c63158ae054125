Partial Class frmSyncAssistant
    Inherits System.Windows.Forms.Form

    Private ReadOnly header As New Panel With {.Dock = DockStyle.Top}
    Private ReadOnly body As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly footer As New Panel With {.Dock = DockStyle.Bottom}

    Private ReadOnly lblTitle As New Label With {.AutoSize = False, .ForeColor = Color.White,
                        .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
    Private ReadOnly lblBody As New Label With {.AutoSize = False, .ForeColor = TextMuted,
                        .Font = New Font("Segoe UI", 10)}
    Private ReadOnly lblChecks As New Label With {.AutoSize = False, .ForeColor = Color.White,
                        .Font = New Font("Segoe UI", 10)}
    Private ReadOnly pnlContent As New Panel
    Private ReadOnly flpOptions As New FlowLayoutPanel With {.FlowDirection = FlowDirection.LeftToRight,
                     .WrapContents = True, .AutoSize = False}
    Private ReadOnly btnNext As Button
    Private ReadOnly btnBack As Button
    Private ReadOnly btnCancel As Button

End Class
