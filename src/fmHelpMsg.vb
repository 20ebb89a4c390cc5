''' <summary>
''' Help box behind the info link: how to get the projector detected.
''' </summary>
Public Class fmHelpMsg
    Inherits Form

    Public Sub New()
        Dim lblHelp As New Label
        Dim btOK As New Button
        lblHelp.Location = New Point(12, 12)
        lblHelp.Size = New Size(360, 130)
        lblHelp.Text = "The projector was not detected. Please check that:" & vbCrLf & _
            "- the projector is plugged in and switched on," & vbCrLf & _
            "- the USB cable joins the projector to this computer," & vbCrLf & _
            "- the USB driver for the projector is installed." & vbCrLf & vbCrLf & _
            "Once the projector is detected, click Start."
        btOK.Text = "OK"
        btOK.DialogResult = DialogResult.OK
        btOK.Location = New Point(150, 150)
        Controls.Add(lblHelp)
        Controls.Add(btOK)
        AcceptButton = btOK
        ClientSize = New Size(384, 185)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Projector not detected"
    End Sub
End Class
