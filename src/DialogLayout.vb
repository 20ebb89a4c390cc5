''' <summary>
''' The frame the program's small dialogs share: a fixed box of the given client size, with OK,
''' and Cancel where asked, in its bottom right corner.
''' </summary>
Friend Module DialogLayout
    Friend Sub LayOutDialog(ByVal dlg As Form, ByVal title As String, ByVal width As Integer, ByVal height As Integer, ByVal withCancel As Boolean)
        dlg.ClientSize = New Size(width, height)
        dlg.AcceptButton = AddButton(dlg, "OK", DialogResult.OK, If(withCancel, 168, 87))
        If withCancel Then dlg.CancelButton = AddButton(dlg, "Cancel", DialogResult.Cancel, 87)
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.Text = title
    End Sub

    Private Function AddButton(ByVal dlg As Form, ByVal text As String, ByVal result As DialogResult, ByVal right As Integer) As Button
        Dim bt As New Button
        bt.Text = text
        bt.DialogResult = result
        bt.SetBounds(dlg.ClientSize.Width - right, dlg.ClientSize.Height - 35, 75, 23)
        dlg.Controls.Add(bt)
        Return bt
    End Function
End Module
