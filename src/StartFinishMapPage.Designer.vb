Partial Class StartFinishMapPage

    Private ReadOnly map As New MapView With {.Dock = DockStyle.Fill}
    Private ReadOnly toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .WrapContents = False, .AutoSize = False}
    Private ReadOnly lblStatus As New Label With {.Dock = DockStyle.Bottom, .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}

End Class
