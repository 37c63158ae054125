Partial Class frmExportRange
    Inherits Form

    Private ReadOnly chkOverlay, chkFastCopy As CheckBox
    Private ReadOnly txtStart, txtEnd, txtLength As TextBox
    ''' <summary>Notes that wrap their text. FitBottomNotes() gives lblFastCopyNote and lblTrial their real height.</summary>
    Private ReadOnly lblOverlayNote, lblTo, lblFastCopyNote, lblTrial, lblError As Label
    Private ReadOnly btnStart, btnEnd As Button
    Private ReadOnly rbLap, rbFastest, rbLaps, rbCustom, rbWhole As RadioButton
    Private ReadOnly cboFrom, cboTo, cboSize As ComboBox
    Private btnOk, btnClose As Button
End Class
