Imports Jungo.baker_lib

''' <summary>
''' The tab of one attached device: the pipes of its active setting in a list, control pipe 0
''' first. The chosen pipe is the active one, the first when the tab opens.
''' </summary>
Public Class DeviceTabPage
    Inherits TabPage

    Private ReadOnly mainForm As baker
    Private ReadOnly usbDev As BAKER_Device
    Private activePipe As BAKER_Pipe
    Friend WithEvents lvPipes As New ListView

    Public Sub New(ByVal mainForm As baker, ByVal usbDev As BAKER_Device)
        MyBase.New(usbDev.DeviceDescription)
        Me.mainForm = mainForm
        Me.usbDev = usbDev
        lvPipes.Dock = DockStyle.Fill
        lvPipes.View = View.Details
        lvPipes.FullRowSelect = True
        lvPipes.HideSelection = False
        lvPipes.MultiSelect = False
        lvPipes.Columns.Add("Pipe", 50)
        lvPipes.Columns.Add("Type", 70)
        lvPipes.Columns.Add("Direction", 70)
        lvPipes.Columns.Add("Packet size", 80)
        Controls.Add(lvPipes)
        UpdateAlternateSettings()
    End Sub

    Public Function GetUsbDev() As BAKER_Device
        Return usbDev
    End Function

    Public Function GetActivePipe() As BAKER_Pipe
        Return activePipe
    End Function

    Public Function GetActivePipeNum() As UInt32
        Return activePipe.GetPipeNum()
    End Function

    ' Makes item index of the pipe list the active pipe; False where there is no such item.
    Public Function SetPipeListView(ByVal index As Integer) As Boolean
        If index >= lvPipes.Items.Count Then Return False
        activePipe = usbDev.GetPipes()(index)
        lvPipes.Items(index).Selected = True
        Return True
    End Function

    ' Lists the pipes again, after the device's alternate setting has changed.
    Public Sub UpdateAlternateSettings()
        lvPipes.Items.Clear()
        For Each pipe As BAKER_Pipe In usbDev.GetPipes()
            Dim info = pipe.GetPipeInfo()
            lvPipes.Items.Add(New ListViewItem(New String() {"0x" & Hex(info.dwNumber), info.type.ToString, info.direction.ToString, info.dwMaximumPacketSize.ToString}))
        Next
        SetPipeListView(0)
        If Parent IsNot Nothing Then mainForm.UpdateButtons()
    End Sub

    Private Sub lvPipes_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvPipes.SelectedIndexChanged
        If lvPipes.SelectedIndices.Count = 0 Then Exit Sub
        Dim pipe As BAKER_Pipe = usbDev.GetPipes()(lvPipes.SelectedIndices(0))
        ' SetPipeListView made its pipe active already: only a pipe the user picks updates the buttons.
        If pipe Is activePipe Then Exit Sub
        activePipe = pipe
        mainForm.UpdateButtons()
    End Sub
End Class
