''' <summary>
''' A small progress dialog shown while an export runs, driven from the export loop.
''' Cancel raises CancelRequested for the caller to stop the export.
''' </summary>
Public Class frmExportProgress
    Inherits Form

    ''' <summary>
    ''' This is raised from the Cancel click. The dialog itself stops nothing; the handler must
    ''' stop the export.
    ''' </summary>
    Public Event CancelRequested()

    ''' <summary>
    ''' A range of 0 to 1000 gives the bar 0.1% steps.
    ''' </summary>
    Private ReadOnly bar As New ProgressBar() With {
        .Minimum = 0, .Maximum = 1000, .Location = New Point(24, 64), .Size = New Size(412, 22)}
    Private ReadOnly lblStatus As New Label() With {
        .Location = New Point(24, 24), .Size = New Size(412, 30), .Font = New Font("Segoe UI", 10)}
    Private ReadOnly lblResults As New Label() With {
        .Location = New Point(24, 108), .Size = New Size(290, 24), .Font = New Font("Segoe UI", 9)}
    Private ReadOnly btnCancel As New Button() With {
        .Text = "Cancel", .Location = New Point(326, 104), .Size = New Size(110, 34)}

    Public Sub New(title As String)
        MyBase.New()
        Text = title
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' There is no title-bar close box, so Cancel is the way to stop from this dialog.
        ControlBox = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(460, 156)

        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.BackColor = Color.FromArgb(33, 48, 64)
        btnCancel.ForeColor = Color.White
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)

        lblStatus.Text = "Starting..."
        AddHandler btnCancel.Click, Sub()
                                        ' Disabling the button first means CancelRequested is
                                        ' raised at most once.
                                        btnCancel.Enabled = False
                                        lblStatus.Text = "Cancelling..."
                                        RaiseEvent CancelRequested()
                                    End Sub
        Controls.AddRange({lblStatus, bar, lblResults, btnCancel})
    End Sub

    ''' <summary>Updates the bar and the percentage text.</summary>
    Public Sub SetProgress(fraction As Double)
        ' The export loop may still report progress after the dialog has been closed and
        ' disposed.
        If IsDisposed Then Return
        ' The bar value is clamped to 0 to 1000; 0.4567 gives 457, and 1.2 gives 1000. The
        ' text shows the unclamped fraction, so 0.4567 shows as about 46%.
        bar.Value = Math.Max(0, Math.Min(1000, CInt(fraction * 1000)))
        lblStatus.Text = $"Exporting... {fraction:P0}"
    End Sub

    ''' <summary>Shows a line of its own under the bar, such as the time reached.</summary>
    Public Sub SetResultsLine(text As String)
        If IsDisposed Then Return
        lblResults.Text = text
    End Sub
End Class
