Imports Jungo.baker_lib

''' <summary>
''' Lets the user choose one of the device's interfaces and alternate settings.
''' </summary>
Public Class FormChangeSettings
    Inherits Form

    Friend ReadOnly lstSettings As New ListBox
    Private ReadOnly choices As New List(Of UInt32())

    Public Sub New(ByVal usbDev As BAKER_Device)
        For Each iface In usbDev.GetInterfaces()
            For Each setting In iface.pAlternateSettings
                lstSettings.Items.Add(String.Format("Interface {0}, alternate setting {1}{2}", iface.bInterfaceNumber, setting.bAlternateSetting, If(setting Is iface.pActiveAltSetting, " (active)", "")))
                choices.Add(New UInt32() {iface.bInterfaceNumber, setting.bAlternateSetting})
            Next
        Next
        lstSettings.SelectedIndex = 0
        lstSettings.SetBounds(12, 12, 300, 95)
        Controls.Add(lstSettings)
        LayOutDialog(Me, "Change active alternate setting", 324, 147, True)
    End Sub

    Public Function GetChosenInterface() As UInt32
        Return choices(lstSettings.SelectedIndex)(0)
    End Function

    Public Function GetChosenSetting() As UInt32
        Return choices(lstSettings.SelectedIndex)(1)
    End Function
End Class
