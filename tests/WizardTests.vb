Imports System.Reflection
Imports baker_diag
Imports Jungo.baker_lib

Public Class WizardTests
    ' The byte sum of an image made by Rig.Image, from offset 0x8000.
    Private Shared Function Sum(ByVal fileName As String) As Long
        ' The total is a Long, so a 4 MB image, whose bytes never exceed 250, sums without
        ' overflow; the caller shows it in eight hex digits.
        Dim bytes() As Byte = File.ReadAllBytes(fileName)
        Dim total As Long = 0
        For i As Integer = &H8000 To bytes.Length - 1
            total += bytes(i)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Model index 1 is picked because index 0 leaves Browse disabled. The open-file answer is
    ''' queued ahead of any others, because the rig answers modal dialogs in the order they appear.
    ''' </summary>
    Private Shared Sub Browse(ByVal rig As Rig, ByVal fileName As String, ParamArray answers() As Action(Of Form))
        rig.Form.cbModel.SelectedIndex = 1
        rig.Answer(Rig.OpenFile(fileName))
        rig.Answer(answers)
        ' PerformClick returns only after every dialog it opened is closed: the rig's timer
        ' answers them while the modal loop pumps messages.
        rig.Form.btBrowse.PerformClick()
    End Sub

    ' Runs Timer1_Tick's state machine, as its timer does but faster, until it is idle again.
    ' Until then Start stays locked and the status tells the step.
    Private Shared Sub RunUpdate(ByVal rig As Rig)
        ' Timer1_Tick is private, so it is fetched by reflection and called directly rather than
        ' waiting for the form's own timer interval.
        Dim tick As MethodInfo = GetType(baker).GetMethod("Timer1_Tick", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Each check of the condition runs 100 ticks, and WaitFor pumps messages between batches.
        ' A DownLoadStatus of 0 ends the wait; any other value must keep Start disabled and show a
        ' step name, with 300 seconds allowed in total.
        rig.WaitFor(Function()
                        For i As Integer = 1 To 100
                            tick.Invoke(rig.Form, {Nothing, EventArgs.Empty})
                        Next
                        If CByte(rig.Field("DownLoadStatus")) = 0 Then Return True
                        Assert.False(rig.Form.btStart.Enabled)
                        Assert.Matches("^(Erasing|Downloaded|Verifying)", rig.Form.tbStatus.Text)
                        Return False
                    End Function, 300)
    End Sub

    <Fact>
    Public Sub StartShowsTheWizardAndCountsTheProjectors()
        ' One stub file in the USB folder gives one device, so the constructor returns once one
        ' tab exists.
        Using rig As New Rig("projector")
            Assert.Equal("1", rig.Form.lblNumDevices.Text)
            Assert.Equal("Select projector model above.", rig.Form.tbStatus.Text)
            Assert.False(rig.Form.btBrowse.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PlugAndUnplugAddAndRemoveDeviceTabs()
        Using rig As New Rig()
            Dim tabs As TabControl = rig.Form.tabDevices
            Assert.Equal("0", rig.Form.lblNumDevices.Text)
            rig.Plug("a")
            rig.WaitFor(Function() tabs.TabCount = 1)
            rig.Plug("b")
            rig.WaitFor(Function() tabs.TabCount = 2)
            tabs.SelectedIndex = 1
            ' The second tab is selected before unplugging so the test can check that the
            ' surviving page object moves to index 0 rather than being rebuilt.
            Dim second As DeviceTabPage = rig.Form.GetActiveTab()
            Assert.Equal(0UI, second.GetActivePipeNum())
            rig.Unplug("a")
            rig.WaitFor(Function() tabs.TabCount = 1)
            Assert.Same(second, tabs.TabPages(0))
            Assert.Equal("1", rig.Form.lblNumDevices.Text)
            rig.Unplug("b")
            rig.WaitFor(Function() tabs.TabCount = 0)
            ' Browse still succeeds with no device; the status then reports the missing projector
            ' instead of readiness.
            Browse(rig, rig.Image(&H100000))
            Assert.Equal("Projector not detected. ", rig.Form.tbStatus.Text)
            Assert.False(rig.Form.btStart.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAModelEnablesBrowseWithItsPrefix()
        Using rig As New Rig()
            rig.Form.cbModel.SelectedIndex = 2
            Assert.True(rig.Form.btBrowse.Enabled)
            ' The open-file dialog is cancelled; only the filter built from the chosen model's
            ' prefix is checked.
            rig.Answer(AddressOf Rig.Cancel)
            rig.Form.btBrowse.PerformClick()
            Assert.Equal("Image Files (RenlaVik_IN2104_AZG*.img)|RenlaVik_IN2104_AZG*.img", rig.Form.OpenFileDialog1.Filter)
            rig.Form.cbModel.SelectedIndex = 0
            Assert.False(rig.Form.btBrowse.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub BrowseTakesAnImageAndShowsItsChecksum()
        Using rig As New Rig("projector")
            Dim image As String = rig.Image(&H104000)
            Browse(rig, image)
            ' Expects the checksum over the image from offset 0x8000, in the same form Sum
            ' produces.
            Assert.Equal("0x" & Sum(image).ToString("X8"), rig.Form.tbCheck.Text)
            ' 0x104000 bytes round up to the next 64K boundary: 0x104000 becomes 0x110000.
            Assert.Equal(&H110000, rig.Field("FileSize"))
            Assert.True(rig.Form.btStart.Enabled)
            Assert.Equal("Ready to start update. Click Start above.", rig.Form.tbStatus.Text)
            ' Another model drops the image: picking a pipe leaves Start off.
            rig.Form.cbModel.SelectedIndex = 2
            rig.Choose(1)
            Assert.False(rig.Form.btStart.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutProjectorTheInfoLinkOpensTheHelpBox()
        Using rig As New Rig()
            Browse(rig, rig.Image(&H100000))
            Assert.Equal("Projector not detected. ", rig.Form.tbStatus.Text)
            Assert.True(rig.Form.llInfo.Visible)
            Assert.False(rig.Form.btStart.Enabled)
            rig.Answer(AddressOf Rig.Accept)
            ' LinkLabel has no PerformClick, so its protected OnLinkClicked is invoked to raise
            ' LinkClicked with the first link. The Accept answer queued before it closes the help
            ' box that opens.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rig.Form.llInfo, {New LinkLabelLinkClickedEventArgs(rig.Form.llInfo.Links(0))})
            Assert.IsType(Of fmHelpMsg)(rig.Dialogs.Last())
        End Using
    End Sub

    <Fact>
    Public Sub BrowseTakesOneToFourMegabytesRoundedUpTo64K()
        Using rig As New Rig("projector")
            ' Each size lies one byte outside the 1 MB to 4 MB range, so an "Error" box appears
            ' and is accepted, and neither a checksum nor a size is kept.
            For Each size As Integer In {&HFFFFF, &H400001}
                Browse(rig, rig.Image(size), AddressOf Rig.Accept)
                Assert.Equal("Error", rig.Dialogs.Last().Text)
                Assert.Equal("", rig.Form.tbCheck.Text)
                Assert.Equal(0, rig.Field("FileSize"))
            Next
            Browse(rig, rig.Image(&H100000))
            Assert.Equal(&H100000, rig.Field("FileSize"))
            ' 0x3F0001 is one byte past a 64K boundary, so it rounds up to the 4 MB limit and is
            ' accepted.
            Browse(rig, rig.Image(&H3F0001))
            Assert.Equal(&H400000, rig.Field("FileSize"))
        End Using
    End Sub

    <Fact>
    Public Sub StartUpdatesTheProjectorAndVerifiesItsChecksum()
        Using rig As New Rig("projector")
            Browse(rig, rig.Image(&H104000))
            ' The projector's flash past the padded image, at 0x110000, is not erased.
            Dim hDevice As Object = GetType(BAKER_Device).GetField("hDevice", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(rig.Form.GetActiveTab().GetUsbDev())
            Dim flash() As Byte = hDevice.GetType().GetField("flash", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(hDevice)
            ' Byte 0x110000 is the first one past the padded image, so it is set to a known value
            ' that the update must leave alone.
            flash(&H110000) = 0
            ' Two answers accept the notice shown before the update and the success box after it;
            ' Dialogs entry 0 is the open-file dialog, which the later check skips.
            rig.Answer(AddressOf Rig.Accept, AddressOf Rig.Accept)
            rig.Form.btStart.PerformClick()
            RunUpdate(rig)
            Assert.Equal("Download complete .", rig.Form.tbStatus.Text)
            Assert.Equal(0, flash(&H110000))
            Assert.Equal({"IMPORTANT-PLEASE READ!", "Update Successful"}, rig.Dialogs.Skip(1).Select(Function(d) d.Text))
            Assert.True(rig.Form.btStart.Enabled AndAlso rig.Form.cbModel.Enabled)
            ' The buttons follow the update's last pipe, 0x81, though the user had the control pipe.
            Assert.True(rig.Form.btPipeListen.Enabled AndAlso rig.Form.btPipeRead.Enabled AndAlso Not rig.Form.btPipeWrite.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub VerifyReportsAChecksumThatDoesNotMatch()
        Using rig As New Rig("projector")
            Browse(rig, rig.Image(&H100000))
            ' Verifying before anything was written: the projector sums its erased flash.
            rig.Field("DownLoadStatus") = CByte(8)
            RunUpdate(rig)
            Assert.Equal("Checksum Error .", rig.Form.tbStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetImageInputBuildsTheAddressAndDownloadPackets()
        Using rig As New Rig("projector")
            Browse(rig, rig.Image(&H100000))
            ' Values are boxed with the exact types of the private fields, because
            ' FieldInfo.SetValue does not convert between numeric types.
            Dim fields As New Dictionary(Of String, Object) From {{"CommandVal", CByte(3)}, {"BuffCtr", &H12345L}, {"DownLoadSize", CByte(&H20)}, {"DownLoadSizeCtr", CByte(5)}}
            For Each pair In fields
                rig.Field(pair.Key) = pair.Value
            Next
            Dim size As UInt32
            Dim packet() As Byte = Nothing
            Assert.True(rig.Form.GetImageInput(size, packet))
            ' The last byte is the low byte of the sum of every byte but the first:
            ' 0x14+5+0x34+0x29+0x45+0x23+1 = 223 = 0xDF. BuffCtr 0x12345 appears little-endian as
            ' 0x45, 0x23, 1.
            Assert.Equal(New Byte() {2, &H14, 0, 5, 0, &H34, &H29, &H45, &H23, 1, &HDF}, packet)
            rig.Field("CommandVal") = CByte(7)
            rig.Form.GetImageInput(size, packet)
            ' Size 40 is the 7 header bytes, the 0x20 data bytes and 1 checksum byte.
            Assert.Equal(40UI, size)
            Assert.Equal(New Byte() {2, &H14, 0, &H22, 0, &H34, &H25}, packet.Take(7))
            ' The data is copied from Buff starting at BuffCtr, and its length is DownLoadSize.
            Assert.Equal(CType(rig.Field("Buff"), Byte()).Skip(&H12345).Take(&H20), packet.Skip(7).Take(&H20))
            Assert.Equal(CByte(packet.Take(39).Skip(1).Sum(Function(b) CInt(b)) And &HFF), packet(39))
        End Using
    End Sub

    <Fact>
    Public Sub BothExitButtonsCloseAndEndPendingTransfers()
        ' Each exit button gets its own rig, since clicking it disposes the form.
        For Each exitButton As Func(Of baker, Button) In {Function(f As baker) f.btExit, Function(f As baker) f.Button3}
            Using rig As New Rig("projector")
                Dim pipe = rig.Choose(1).GetActivePipe()
                ' Listening on pipe 1 starts a transfer that is still pending when the form
                ' closes.
                rig.Form.btPipeListen.PerformClick()
                Assert.True(pipe.IsInUse())
                exitButton(rig.Form).PerformClick()
                Assert.True(rig.Form.IsDisposed)
                ' The pending transfer must end once the form is gone, and must not be logged as a
                ' failure.
                rig.WaitFor(Function() Not pipe.IsInUse())
                Assert.DoesNotContain("Transfer Failed", rig.Form.txtLog.Text)
            End Using
        Next
    End Sub
End Class
