''' <summary>
''' Help box behind the info link: how to get the projector detected.
''' </summary>
Public Class fmHelpMsg
    Inherits Form

    Public Sub New()
        Dim lblHelp As New Label
        lblHelp.Location = New Point(12, 12)
        lblHelp.Size = New Size(360, 130)
        lblHelp.Text = "The projector was not detected. Please check that:" & vbCrLf & _
            "- the projector is plugged in and switched on," & vbCrLf & _
            "- the USB cable joins the projector to this computer," & vbCrLf & _
            "- the USB driver for the projector is installed." & vbCrLf & vbCrLf & _
            "Once the projector is detected, click Start."
        Controls.Add(lblHelp)
        LayOutDialog(Me, "Projector not detected", 384, 185, False)
    End Sub
End Class
