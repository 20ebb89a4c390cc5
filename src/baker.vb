' Drives a firmware update of a USB-attached projector, plus generic pipe read, write, listen and
' reset controls, through a device-manager library whose attach and detach callbacks add or remove
' one DeviceTabPage per device. Every transfer goes through the active tab's active pipe.
' btBrowse_Click checks the image size, copies the image into Buff, pads it to 64 KB blocks and
' sums it into FileCheckSum. btStart_Click sets DownLoadStatus to 10, and Timer1_Tick then moves
' one state per tick: identify, erase, download, verify. Each command is a write of a packet that
' GetImageInput builds from the shared fields CommandVal, BuffCtr, SetFlashSize, DownLoadSize and
' DownLoadSizeCtr, followed by a read of the reply into m_buffer. SystemFlag bit 7 marks that a
' device tab exists and bit 6 marks that an image is loaded; when both are set, Start is enabled.
Imports System.ComponentModel
Imports Jungo.wdapi_dotnet
Imports Jungo.baker_lib

Public Class baker
    ''' <summary>
    ''' Appears in the shutdown label that baker_Closed shows.
    ''' </summary>
    Private Const APP_NAME As String = ".NET USB Sample"
    ''' <summary>
    ''' Passed, together with the driver name and the vendor and product IDs below, to the
    ''' BAKER_DeviceManager constructor in baker_Load.
    ''' </summary>
    Private Const DEFAULT_LICENSE_STRING As String = "YOUR_WINDRIVER_LICENSE_STRING"
    Private Const DEFAULT_DRIVER_NAME As String = "windrvr6"
    Private Const DEFAULT_VENDOR_ID As Short = 0
    Private Const DEFAULT_PRODUCT_ID As Short = 0
    ''' <summary>
    ''' Timeout value passed to every pipe transfer started from this form, both the button-driven
    ''' ones and UsbReadWrite.
    ''' </summary>
    Public Const TIME_OUT As Integer = 30000

    ''' <summary>
    ''' Created in baker_Load and disposed in baker_Closed. Between those two points it may call
    ''' UserDeviceAttach and UserDeviceDetach from threads other than the UI thread.
    ''' </summary>
    Private uDevManager As BAKER_DeviceManager

    ''' <summary>
    ''' The attach and detach delegates let Me.Invoke run the tab-page updates on the thread that
    ''' owns the form.
    ''' </summary>
    Private Delegate Sub D_ATTACH_GUI_CALLBACK(ByVal pDev As BAKER_Device)

    Private Delegate Sub D_DETACH_GUI_CALLBACK(ByVal pDev As BAKER_Device)

    ''' <summary>
    ''' Command codes. Each one indexes the length table in GetImageInput. FlashErase,
    ''' FlashDownload and FlashCheckSum also serve as Timer1_Tick states.
    ''' </summary>
    Private Const ReadStatus As Byte = 0
    Private Const UnlockFirst As Byte = 1
    Private Const UnlockSecond As Byte = 2
    Private Const StartAddr As Byte = 3
    Private Const FlashErase As Byte = 4
    Private Const ProgramMode As Byte = 5
    Private Const FlashSize As Byte = 6
    Private Const FlashDownload As Byte = 7
    Private Const FlashCheckSum As Byte = 8
    Private Const FlashType As Byte = 9
    Private Const FlashManufacturer As Byte = 10
    Private Const ReturnCheckSum As Byte = 11
    Private Const FlashID As Byte = 12

    Private Const BIT_0 As Byte = 1
    Private Const BIT_1 As Byte = 2
    Private Const BIT_2 As Byte = 4
    Private Const BIT_3 As Byte = 8
    Private Const BIT_4 As Byte = 16
    Private Const BIT_5 As Byte = 32
    ''' <summary>
    ''' In SystemFlag, BIT_6 is set once a valid image has been loaded and cleared whenever a model
    ''' is chosen. UpdateButtons sets BIT_7 when a device tab exists and clears it when none does.
    ''' </summary>
    Private Const BIT_6 As Byte = 64
    Private Const BIT_7 As Byte = 128 'Projector Attach Flag

    ''' <summary>
    ''' Image length rounded up to a multiple of 0x10000 by btBrowse_Click. It sets the erase step
    ''' count, the erase length and the end of the download loop.
    ''' </summary>
    Private FileSize As Integer
    ''' <summary>
    ''' Raw file length. Verification sends MaxSize - 0x8000 as the length, so the device sums the
    ''' same bytes as FileCheckSum.
    ''' </summary>
    Private MaxSize As Integer
    ''' <summary>
    ''' Sum of image bytes from offset 0x8000 to MaxSize - 1. It is compared with the 32-bit value
    ''' the device returns in the FlashCheckSum state.
    ''' </summary>
    Private FileCheckSum As Integer
    ''' <summary>
    ''' Image copy indexed by file offset. Bytes past MaxSize stay zero because ReDim without
    ''' Preserve clears the array.
    ''' </summary>
    Private Buff() As Byte
    Private SystemFlag As Integer
    ''' <summary>
    ''' Timer1_Tick state. 10 starts an update, 4, 7 and 8 are the erase, download and verify
    ''' phases, and 0 matches no case, so ticks do nothing.
    ''' </summary>
    Private DownLoadStatus As Byte
    ''' <summary>
    ''' Erase step number during FlashErase; file offset of the next packet during FlashDownload.
    ''' </summary>
    Private DownLoadCtr As Long
    ''' <summary>
    ''' Number of download packets sent so far, shown on ProgressBar1.
    ''' </summary>
    Private ProgressBarCtr As Long
    ''' <summary>
    ''' Holds the packet GetImageInput built for the last write until UsbReadWrite replaces it with
    ''' the reply of the next read. The verify step reads the device checksum from this reply.
    ''' </summary>
    Private m_buffer() As Byte
    ''' <summary>
    ''' Selects which packet GetImageInput builds. Set right before each UsbReadWrite(False).
    ''' </summary>
    Private CommandVal As Byte
    ''' <summary>
    ''' Address sent by the StartAddr packet, shown while erasing, and source offset in Buff for a
    ''' download packet.
    ''' </summary>
    Private BuffCtr As Long
    ''' <summary>
    ''' Length encoded by the FlashSize packet: FileSize - 0x8000 for erase and download, MaxSize -
    ''' 0x8000 for verify.
    ''' </summary>
    Private SetFlashSize As Long
    ''' <summary>
    ''' Payload bytes per download packet. Four packets of 0x38 (56) plus one of 0x20 (32) carry
    ''' exactly 0x100 bytes, so every five packets advance 0x100.
    ''' </summary>
    Private DownLoadSize As Byte
    ''' <summary>
    ''' Cycles 1 to 5. Value 5 selects the short 0x20 packet, in Timer1_Tick and in the packet
    ''' header in GetImageInput alike.
    ''' </summary>
    Private DownLoadSizeCtr As Byte
    ''' <summary>
    ''' Length of the packet GetImageInput is building; returned to UsbReadWrite as the byte count
    ''' to write.
    ''' </summary>
    Private dwSize As Long
    ''' <summary>
    ''' File-name prefix for the open-file filter, chosen by cbModel_SelectedIndexChanged.
    ''' </summary>
    Private FileString As String

    <STAThread()> _
    Shared Sub Main()
        ' Runs the default instance of this form as the application's main window.
        System.Windows.Forms.Application.Run(My.Forms.baker)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub baker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Selecting the first entry raises cbModel_SelectedIndexChanged, which sets Browse, Start
        ' and the status text for that entry.
        cbModel.SelectedIndex = 0
        Dim AttachCb As New D_USER_ATTACH_CALLBACK(AddressOf UserDeviceAttach)
        Dim DetachCb As New D_USER_DETACH_CALLBACK(AddressOf UserDeviceDetach)
        ' From this point the library can report devices. Attach and detach reach the GUI only
        ' through the two callbacks wrapped here.
        uDevManager = New BAKER_DeviceManager(AttachCb, DetachCb, DEFAULT_VENDOR_ID, DEFAULT_PRODUCT_ID, DEFAULT_DRIVER_NAME, DEFAULT_LICENSE_STRING)
        ' No tab exists yet, so this clears BIT_7 and disables Browse and Start.
        UpdateButtons()
    End Sub

#Region " GUI attach/detach callbacks of the BAKER library "

    ' GUI attach callback to a user-specified device 
    Private Sub UserDeviceAttach(ByVal pDev As BAKER_Device)
        Dim attachDevice As New D_ATTACH_GUI_CALLBACK(AddressOf DeviceAttachGuiCb)
        ' Invoke runs DeviceAttachGuiCb on the form's thread and waits for it to finish, because
        ' tab controls may only be changed on the thread that created them.
        Me.Invoke(attachDevice, New Object() {pDev})
    End Sub

    'GUI detach callback to a user-specified device  
    Private Sub UserDeviceDetach(ByVal pDev As BAKER_Device)
        Dim detachDevice As New D_DETACH_GUI_CALLBACK(AddressOf DeviceDetachGuiCb)
        ' Same marshalling as for attach, so the tab is removed on the form's thread before this
        ' call returns.
        Me.Invoke(detachDevice, New Object() {pDev})
    End Sub

    ' GUI attach callback to all devices 
    Private Sub DeviceAttachGuiCb(ByVal pDev As BAKER_Device)
        ' display on UI that new device is attached: 
        lblNumDevices.Text = uDevManager.GetNumOfDevicesAttached.ToString

        ' The page keeps pDev. DeviceDetachGuiCb later finds the page again by comparing that
        ' reference with the detached device.
        Dim DeviceTabPage As DeviceTabPage
        DeviceTabPage = New DeviceTabPage(Me, pDev)

        'Create a new tabpage and add it to the page control: 
        tabDevices.Controls.Add(DeviceTabPage)
    End Sub

#End Region

    ' GUI detach callback to all devices      
    Private Sub DeviceDetachGuiCb(ByVal pDev As BAKER_Device)
        Dim i As Integer
        Dim DeviceTabPage As DeviceTabPage
        ' Tab count before any removal.
        Dim numOfPages As Integer = tabDevices.TabCount

        ' display on UI that device is detached: 
        i = 0
        lblNumDevices.Text = uDevManager.GetNumOfDevicesAttached.ToString

        ' search for the tab page to close and remove it: 
        Do
            DeviceTabPage = tabDevices.TabPages(i)
            i = i + 1
        Loop Until DeviceTabPage.GetUsbDev Is pDev
        ' remove the tab page: 
        tabDevices.Controls.Remove(DeviceTabPage)

    End Sub

#Region " Device State and Script Processing "

    ' Closing the form, updating the GUI and removing externally added code 
    Private Sub baker_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        'Creae a temporary label to inform the user to wait
        Dim wait As New Label
        ' Temporary notice shown while the device manager shuts down in Dispose below.
        wait.Text = "Please wait untill " + APP_NAME + "." + System.Environment.NewLine + "shuts down..."
        wait.Font = New Font(wait.Font.FontFamily, 18, FontStyle.Bold)
        wait.TextAlign = ContentAlignment.MiddleLeft
        wait.Size = New Drawing.Size(400, 200)
        wait.BorderStyle = BorderStyle.None
        wait.Location = New Drawing.Point(200, 100)

        'Disable all device-related buttons
        DisableButtons()

        'Hide device related controls
        tabDevices.Visible = False

        'Display the temporary label
        Me.Controls.Add(wait)
        ' Forces a repaint so the notice and the hidden tabs show before Dispose blocks the
        ' thread.
        Me.Refresh()

        'Wait for all pending requests to complete
        uDevManager.Dispose()
    End Sub

    ' The active device is associated with the current TabPage 
    Public Function GetActiveTab() As DeviceTabPage
        ' make sure the device still exists: 
        If tabDevices.TabCount = 0 Then
            ' Callers check for Nothing and stop, so a button press after the last device left
            ' does nothing.
            Return Nothing
        End If
        ' The selected index of the tab control picks the device used by every transfer on this
        ' form.
        Return tabDevices.GetControl(tabDevices.SelectedIndex)
    End Function

    ' Update active device's GUI and common controls when page has changed 
    Private Sub tabDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabDevices.SelectedIndexChanged
        ' Pipe and Start buttons follow the device on the newly selected tab.
        UpdateButtons()
    End Sub

    Private Sub DisableButtons()
        btBrowse.Enabled = False
        btStart.Enabled = False
        ' Shown whenever no device tab exists, and on shutdown.
        tbStatus.Text = "Select projector model above."
    End Sub

    Delegate Sub safeButtonsAccessCallBack()
    Public Sub UpdateButtons()
        ' make sure the device still exists: 
        If tabDevices.InvokeRequired Then 'update the GUI in his own thread - so invoke is needed
            Dim d As New safeButtonsAccessCallBack(AddressOf UpdateButtons)
            Me.Invoke(d)
        Else
            If tabDevices.TabCount = 0 Then
                ' Clearing BIT_7 means a loaded image alone does not enable Start until a device
                ' appears.
                SystemFlag = SystemFlag And Not BIT_7
                llInfo.Visible = False
                DisableButtons()
                Exit Sub
            End If

            Dim activePage As DeviceTabPage = GetActiveTab()
            If activePage Is Nothing Then ' make sure the device still exists
                Exit Sub
            End If

            ' Pipe buttons reflect the active pipe of the tab on show.
            UpdatePipeButtons(activePage)

            ' Marks a device as present, so btBrowse_Click can enable Start as soon as an image is
            ' loaded.
            SystemFlag = SystemFlag Or BIT_7

            ' Start is enabled here only when an image was loaded as well.
            If (SystemFlag And BIT_6) Then
                tbStatus.Text = "Ready to start update. Click Start above."
                llInfo.Visible = False
                btStart.Enabled = True
            End If
        End If
    End Sub

#End Region

#Region " Pipe Transfer Utilities "

    ' Sets the pipe buttons for the active pipe of activePage, the tab on show.
    Private Sub UpdatePipeButtons(ByVal activePage As DeviceTabPage)
        Dim Pipe As BAKER_Pipe = activePage.GetActivePipe
        btPipeWrite_Update(Pipe)
        btPipeRead_Update(Pipe)
        btPipeListen_Update(Pipe)
        btPipeReset_Update(Pipe)
        btActiveAltSetChange_Update(activePage)
    End Sub

    Private Sub btPipeWrite_Update(ByVal Pipe As BAKER_Pipe)
        ' Writing is allowed on any pipe that is not inbound.
        btPipeWrite.Enabled = Not Pipe.IsPipeDirectionIn
        ' While a transfer is running, the button becomes a stop button. btPipeWrite_Click checks
        ' IsInUse in the same way to decide whether to halt or start.
        If Pipe.IsInUse And btPipeWrite.Enabled Then
            btPipeWrite.Text = "Stop &Writing"
        Else
            btPipeWrite.Text = "&Write To Pipe"
        End If
    End Sub

    Private Sub btPipeRead_Update(ByVal Pipe As BAKER_Pipe)
        ' Reading is off for outbound pipes and while a listen (contiguous transfer) runs on the
        ' pipe.
        btPipeRead.Enabled = Not (Pipe.IsPipeDirectionOut OrElse Pipe.IsContiguous())
        If Pipe.IsInUse And btPipeRead.Enabled Then
            btPipeRead.Text = "Stop &Reading"
        Else
            btPipeRead.Text = "&Read From Pipe"
        End If
    End Sub

    Private Sub btPipeListen_Update(ByVal Pipe As BAKER_Pipe)
        ' Listening is off for outbound and control pipes, and while a single transfer runs.
        ' During a listen the button stays on so that it can stop the listen.
        btPipeListen.Enabled = Not (Pipe.IsPipeDirectionOut OrElse _
            Pipe.IsControlPipe OrElse (Pipe.IsInUse() AndAlso Not Pipe.IsContiguous))
        If Pipe.IsInUse And btPipeListen.Enabled Then
            btPipeListen.Text = "Stop &Listening"
        Else
            btPipeListen.Text = "&Listen To Pipe"
        End If
    End Sub

    Private Sub btPipeReset_Update(ByVal Pipe As BAKER_Pipe)
        ' Reset is refused on control pipes and while any transfer runs on the pipe.
        btPipeReset.Enabled = Not (Pipe.IsControlPipe OrElse Pipe.IsInUse())
    End Sub

    Public Sub btActiveAltSetChange_Update(ByVal activePage As DeviceTabPage)
        Dim numOfAlternates As UInt32 = activePage.GetUsbDev.GetNumOfAlternateSettingsTotal
        ' Enabled only when the device reports more than one alternate setting in total and no
        ' transfer is running on it.
        btActiveAltSetChange.Enabled = numOfAlternates > 1 AndAlso Not activePage.GetUsbDev.IsDeviceTransferring
    End Sub

    ' Transfer completion routine, responsible for both read ahead and non- 
    ' read ahead transfers, sync and async 
    Private Sub TransferCompletion(ByVal pipe As BAKER_Pipe)
        ' The pipe is no longer busy, so the buttons go back from their stop labels.
        UpdateButtons()

        ' GetfRead tells whether the finished transfer was a read, which picks the verb in the log
        ' line.
        Dim request As String = If(pipe.GetfRead, "read", "written")
        If (pipe.GetTransferStatus() = WD_STATUS_SUCCESS) Then
            TraceMsg(String.Format("Transfer completed successfully! Data {0}: {1} ", request, DisplayHexBuffer(pipe.GetBuffer, pipe.GetBytesTransferred)))
        Else
            Dim Err As UInt32 = pipe.GetTransferStatus()
            ' The status is logged both as hex and as the text that utils.Stat2Str gives for it.
            ErrMsg(String.Format("Transfer Failed! Error {0}: {1} ", Err.ToString("X"), utils.Stat2Str(Err)))
        End If
    End Sub

    Private Sub ListenCompletion(ByVal pipe As BAKER_Pipe)

        Dim WdStatus As UInt32 = pipe.GetTransferStatus
        ' btPipeListen_Click clears the contiguous flag before halting the pipe. A
        ' WD_WINDRIVER_STATUS_ERROR seen with the flag already clear is therefore the user's stop
        ' and is not reported as a failure.
        Dim WasStopped As Boolean = (WdStatus = WD_WINDRIVER_STATUS_ERROR) AndAlso (Not pipe.IsContiguous)

        If (WdStatus <> WD_STATUS_SUCCESS) And Not WasStopped Then
            ErrMsg(String.Format("Transfer Failed! Error {0}: {1} ", WdStatus.ToString("X"), utils.Stat2Str(WdStatus)))
            pipe.SetContiguous(False) ' a failed read ends the listen
        Else
            ' On success, or on a user stop, the bytes received are logged as hex.
            TraceMsg(String.Format("{0}", DisplayHexBuffer(pipe.GetBuffer, pipe.GetBytesTransferred)))
        End If
        ' Refreshes the Listen button, which changes once the contiguous flag is cleared.
        UpdateButtons()

    End Sub

    Private Sub SingleTransfer(ByVal fRead As Boolean)
        Dim DeviceTabPage As DeviceTabPage
        DeviceTabPage = GetActiveTab()
        If DeviceTabPage Is Nothing Then
            Exit Sub
        End If

        Dim tData() As Byte = Nothing
        Dim tCount As UInt32 = 0
        Dim transferTime As UInt32 = TIME_OUT
        Dim dwOptions As UInt32 = 0
        Dim p As BAKER_Pipe = DeviceTabPage.GetActivePipe
        Dim pipeNum As UInt32 = DeviceTabPage.GetActivePipeNum
        Dim IsControlPipe As Boolean = p.IsControlPipe
        ' The dialog collects the byte count, the data and, for a control pipe, the setup packet.
        Dim inputDlg As FormTransfers = New FormTransfers(fRead, IsControlPipe)
        ' Eight-byte setup packet, filled by the dialog and used only by the control-pipe transfer
        ' below.
        Dim buffer(7) As Byte
        Dim RW_str As String
        ' Passed only to the asynchronous transfer. The control-pipe branch calls
        ' TransferCompletion itself.
        Dim completionCb As New D_USER_TRANSFER_COMPLETION(AddressOf TransferCompletion)

        ' only zero length packets may be transferred by a control pipe 
        If Not inputDlg.GetInput(tCount, tData, buffer) Then Exit Sub

        If fRead Then
            RW_str = "reading from"
        Else
            RW_str = "writing to"
        End If
        TraceMsg(String.Format("began {0} {1} pipe number 0x{2:X}", RW_str, DeviceTabPage.GetUsbDev.DeviceDescription, pipeNum))

        ' Control transfers run synchronously, so completion is reported right away. Other pipes
        ' return at once and the library calls completionCb when the transfer ends.
        If (p.IsControlPipe()) Then
            Dim BytesTransferred As UInt32 = 0
            p.UsbPipeTransfer(fRead, dwOptions, tData, tCount, BytesTransferred, buffer, transferTime)
            TransferCompletion(p)
        Else
            p.UsbPipeTransferAsync(fRead, dwOptions, tData, tCount, transferTime, completionCb)
        End If

    End Sub

    Private Function DisplayHexBuffer(ByVal buff() As Byte, ByVal dwBuffSize As UInt32) As String
        Dim tempStr As String = ""
        Dim Ctr As Integer

        ' Prints each byte in hex with no leading zero, followed by a space. For example, {0x0A,
        ' 0xFF} gives "A FF ". When dwBuffSize is 0 the loop runs from 0 to -1, so only the
        ' newline is returned.
        For Ctr = 0 To CInt(dwBuffSize) - 1
            tempStr = tempStr + buff(Ctr).ToString("X") + " "
        Next
        tempStr = tempStr + Environment.NewLine
        Return tempStr
    End Function

    ' Read from WDC pipe 
    Private Sub btPipeRead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPipeRead.Click
        Dim activePage As DeviceTabPage = GetActiveTab()
        If activePage Is Nothing Then
            Exit Sub ' make sure the device still exists
        End If
        Dim Pipe As BAKER_Pipe = activePage.GetActivePipe

        ' The same button starts a read or, when the pipe is busy, halts it.
        If (Pipe.IsInUse()) Then 'stop transfering
            Pipe.HaltTransferOnPipe()
        Else 'start a transfer
            SingleTransfer(True)
        End If

        UpdateButtons()
    End Sub

    ' Write to WDC pipe 
    Private Sub btPipeWrite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPipeWrite.Click
        Dim activePage As DeviceTabPage = GetActiveTab()
        If activePage Is Nothing Then
            Exit Sub ' make sure the device still exists
        End If
        Dim Pipe As BAKER_Pipe = activePage.GetActivePipe
        ' Same toggle as the read button, but for writing.
        If (Pipe.IsInUse()) Then 'stop transfering
            Pipe.HaltTransferOnPipe()
        Else 'start a transfer
            SingleTransfer(False)
        End If

        UpdateButtons()
    End Sub

    Private Sub btPipeListen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPipeListen.Click
        Dim activePage As DeviceTabPage = GetActiveTab()
        If activePage Is Nothing Then
            Exit Sub ' make sure the device still exists
        End If
        Dim Pipe As BAKER_Pipe = activePage.GetActivePipe

        Dim completionCb As New D_USER_TRANSFER_COMPLETION(AddressOf ListenCompletion)

        If (Pipe.IsInUse()) Then 'stop transfering
            ' Clearing the contiguous flag before the halt lets ListenCompletion treat the
            ' resulting error as a normal stop.
            Pipe.SetContiguous(False)
            Pipe.HaltTransferOnPipe()
        Else 'start a transfer
            Dim dwOptions As UInt32 = 0
            ' The contiguous flag marks the transfer as a listen. btPipeRead_Update and
            ' btPipeListen_Update read it to set the buttons.
            Pipe.SetContiguous(True)
            TraceMsg(String.Format("began listening to {0} pipe number 0x{1:X}", activePage.GetUsbDev.DeviceDescription, Pipe.GetPipeNum()))
            ' Starts an asynchronous read; ListenCompletion receives the result.
            Pipe.UsbPipeTransferAsync(True, dwOptions, TIME_OUT, completionCb)
        End If

        UpdateButtons()
    End Sub

    Private Sub btPipeReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPipeReset.Click
        Dim activePage As DeviceTabPage = GetActiveTab()
        If activePage Is Nothing Then
            Exit Sub ' make sure the device still exists
        End If
        Dim Pipe As BAKER_Pipe = activePage.GetActivePipe
        TraceMsg(String.Format("reseting {0} pipe number 0x{1:X}", activePage.GetUsbDev.DeviceDescription, Pipe.GetPipeNum()))
        ' Resets the active pipe; btPipeReset_Update has already disabled the button for control
        ' pipes and busy pipes.
        Pipe.ResetPipe()
    End Sub

    Private Sub btActiveAltSetChange_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btActiveAltSetChange.Click
        Dim activePage As DeviceTabPage = GetActiveTab()
        If activePage Is Nothing Then Exit Sub

        Dim usbDev As BAKER_Device = activePage.GetUsbDev

        ' Open the Change Device Settings dialog-box 
        Dim setDeviceDlg As New FormChangeSettings(usbDev)
        Dim dlgResult As DialogResult = setDeviceDlg.ShowDialog
        If dlgResult = DialogResult.OK Then
            ' Interface and setting chosen in the dialog; they are applied only when the dialog
            ' returns OK.
            Dim chosenDevInterface As UInt32 = setDeviceDlg.GetChosenInterface()
            Dim chosenDevSetting As UInt32 = setDeviceDlg.GetChosenSetting()

            'Attempt to change the device's setting
            Dim stp As UInt32 = usbDev.ChangeAlternateSetting(chosenDevInterface, chosenDevSetting)
            If (stp <> WD_STATUS_SUCCESS) Then
                ErrMsg(String.Format("Failed to change the device's setting to the one chosen: {0}", utils.Stat2Str(stp)))
            Else
                ' After a successful change, the page redisplays the pipes of the new setting.
                activePage.UpdateAlternateSettings()
            End If
        End If

    End Sub

#End Region

#Region " Trace and Error Log Utilities "

    Private Sub btLogClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btLogClear.Click
        txtLog.Clear()
    End Sub

    Private Sub btExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btExit.Click
        ' Closing raises baker_Closed, which disposes the device manager before the form itself is
        ' disposed.
        Close()
        Dispose()
    End Sub

    Delegate Sub safeLogTextCallBack(ByVal sMsg As String)
    Private Sub SafeLogText(ByVal sMsg As String)
        ' this function ensures thread safe log 
        If txtLog.InvokeRequired Then
            Dim d As New safeLogTextCallBack(AddressOf SafeLogText)
            Me.Invoke(d, New Object() {sMsg})
        Else
            txtLog.AppendText(sMsg)
        End If
    End Sub

    Public Sub TraceMsg(ByVal sMsg As String)
        ' add new line 
        SafeLogText(sMsg)
        ' Each message ends with a line break so that log entries never run together.
        SafeLogText(Environment.NewLine)
    End Sub

    Public Sub ErrMsg(ByVal sMsg As String)
        ' add new line 
        SafeLogText(sMsg)
        ' Errors go to the same log as traces, in the same format.
        SafeLogText(Environment.NewLine)
    End Sub

#End Region

#Region "Script Processing"

    Private Sub btBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBrowse.Click
        Dim i As Long
        Dim iChecksum As Long
        Dim astr As String
        Dim ctr As Long
        Dim xFile As String
        Dim binD As System.IO.BinaryReader
        Dim analysis() As Byte
        Dim fi As System.IO.FileInfo
        Dim fs As System.IO.FileStream
        Dim flen As Long


        ' For a prefix P, the filter is "Image Files (P*.img)|P*.img", so the dialog shows only
        ' images named for the chosen model.
        OpenFileDialog1.Filter = "Image Files (" & FileString & "*.img)|" & FileString & "*.img"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            If OpenFileDialog1.FileNames.Length > 0 Then
                tbFileName.Text = OpenFileDialog1.FileName
                xFile = tbFileName.Text
                'load file
                fi = New System.IO.FileInfo(xFile)
                flen = fi.Length
                fs = New System.IO.FileStream(xFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                binD = New System.IO.BinaryReader(fs)
                ' The whole file is read into memory in one call.
                analysis = binD.ReadBytes(flen)
                'analysis file
                iChecksum = 0
                MaxSize = analysis.Length
                ' Accepts 0x100000 to 0x400000 bytes inclusive. Any other size clears the sizes
                ' and the checksum box and leaves BIT_6 and Start unchanged.
                If (MaxSize < &H100000) Or (MaxSize > &H400000) Then 'File Size < 1024K or > 4096K
                    FileSize = 0
                    MaxSize = 0
                    tbCheck.Text = ""
                    binD.Close()
                    i = MsgBox("Error : Failed to open File .", MsgBoxStyle.Exclamation, "Error")
                    If (i = MsgBoxResult.Yes) Then
                        End
                    End If
                Else
                    ' A size already on a 64 KB boundary is used as it is.
                    If (MaxSize Mod &H10000 = 0) Then
                        FileSize = MaxSize
                    Else
                        ' Rounds up to the next 64 KB boundary: MaxSize + 0x10000 - (MaxSize Mod
                        ' 0x10000). For example, MaxSize 0x108000 gives (16.5 + 1) * 0x10000 -
                        ' 0x8000 = 0x110000.
                        FileSize = ((MaxSize / &H10000) + 1) * &H10000 - (MaxSize Mod &H10000) 'Set to mutiple of 64k bytes
                    End If
                    ' One element more than FileSize. The padding after MaxSize is zero, and those
                    ' zeros are downloaded too.
                    ReDim Buff(FileSize)
                    iChecksum = 0
                    For i = 0 To (MaxSize - 1) Step 1
                        ' The first 0x8000 bytes are left out of the sum; download and verify also
                        ' start at offset 0x8000.
                        If i >= &H8000 Then
                            iChecksum = iChecksum + analysis(i)
                        End If
                        Buff(i) = analysis(i)
                    Next i
                    tbCheck.Text = "0x"
                    astr = Hex(iChecksum)
                    FileCheckSum = iChecksum
                    ' Pads the display to eight hex digits. For example, a sum of 0x1234 shows as
                    ' 0x00001234.
                    If astr.Length < 8 Then
                        For ctr = astr.Length To 7 Step 1
                            tbCheck.Text = tbCheck.Text & "0"
                        Next ctr
                    End If
                    tbCheck.Text = tbCheck.Text & Hex(iChecksum)
                    binD.Close()

                    'enable Start button
                    SystemFlag = SystemFlag Or BIT_6
                    ' Start is enabled only when a device is already present; otherwise the help
                    ' link is shown.
                    If (SystemFlag And BIT_7) Then
                        tbStatus.Text = "Ready to start update. Click Start above."
                        llInfo.Visible = False
                        btStart.Enabled = True
                    Else
                        tbStatus.Text = "Projector not detected. "
                        llInfo.Visible = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub cbModel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbModel.SelectedIndexChanged
        ' After the first choice, the list becomes non-editable.
        cbModel.DropDownStyle = ComboBoxStyle.DropDownList
        ' Any new choice drops the loaded image, so UpdateButtons leaves Start off.
        SystemFlag = SystemFlag And Not BIT_6

        'on model selection:
        If cbModel.SelectedItem <> "Select ..." Then
            btBrowse.Enabled = True
            btStart.Enabled = False
            tbStatus.Text = "Click Browse above to select a firmware update file."
            tbFileName.Text = "C:\"
            tbCheck.Text = ""

            ' An entry not listed here leaves FileString as it was.
            Select Case (cbModel.SelectedItem.ToString)
                Case "RenlaVik IN2102 (AZFxxxxxxxxx)"
                    FileString = "RenlaVik_IN2102_AZF"
                Case "RenlaVik IN2104 (AZGxxxxxxxxx)"
                    FileString = "RenlaVik_IN2104_AZG"
                Case "RenlaVik IN2106 (AZHxxxxxxxxx)"
                    FileString = "RenlaVik_IN2106_AZH"

                Case "RenlaVik IN2102EP (AZMxxxxxxxxx)"
                    FileString = "RenlaVik_IN2102EP_AZM"
                Case "RenlaVik IN2104EP (AZNxxxxxxxxx)"
                    FileString = "RenlaVik_IN2104EP_AZN"
                Case "RenlaVik IN2106EP (BACxxxxxxxxx)"
                    FileString = "RenlaVik_IN2106EP_BAC"
                Case "RenlaVik IN25 (BADxxxxxxxxx)"
                    FileString = "RenlaVik_IN25_BAD"
                Case "RenlaVik IN27 (BAExxxxxxxxx)"
                    FileString = "RenlaVik_IN27_BAE"
                Case "RenlaVik IN27W (BAFxxxxxxxx)"
                    FileString = "RenlaVik_IN27W_BAF"
                Case "Velvolio IN2104EP (AZNxxxxxxxxx)"
                    FileString = "Velvolio_IN2104EP_AZN"
            End Select
        Else
            tbStatus.Text = "Select projector model above."
            btBrowse.Enabled = False
            btStart.Enabled = False
            tbFileName.Text = "C:\"
            tbCheck.Text = ""
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Same shutdown path as btExit_Click: Close runs baker_Closed, then the form is disposed.
        Close()
        Dispose()
    End Sub

    Private Sub llInfo_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llInfo.LinkClicked
        ' Modal help form, reached from the link shown when no projector is found.
        Dim helpmsg As fmHelpMsg = New fmHelpMsg
        helpmsg.ShowDialog()
    End Sub

    Private Sub btStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btStart.Click
        'warn user to unplug power, etc. during flash. 
        Dim exitFlash As MsgBoxResult
        Dim warnTitle As String = "IMPORTANT-PLEASE READ!"
        Dim warnMessage As String = _
            "During the firmware update:" & vbCrLf & _
            "- DO NOT unplug the project power cord or USB cable" & vbCrLf & _
            "- DO NOT start or exit any programs" & vbCrLf & vbCrLf & _
            "If the firmware update is interrupted, the projector may become inoperable and may require service."
        exitFlash = MsgBox(warnMessage, MsgBoxStyle.Exclamation, warnTitle)
        If (exitFlash = MsgBoxResult.Yes) Then
            End
        End If

        ' FileSize reaches 0x100000 only after a valid image was loaded. State 10 makes the next
        ' Timer1 tick begin the update.
        If FileSize >= &H100000 Then
            DownLoadStatus = 10
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim activePage As DeviceTabPage
        activePage = GetActiveTab()
        If activePage Is Nothing Then ' the projector was unplugged: the update is dropped until Start
            DownLoadStatus = 0
            Exit Sub
        End If

        ' States 4, 7 and 8 reuse the values of FlashErase, FlashDownload and FlashCheckSum.
        ' The value 10 is used only as a state here.
        Select Case (DownLoadStatus)
            Case (10)
                ' User controls stay disabled for the whole update and are turned back on only at
                ' the end of the verify state.
                btStart.Enabled = False
                btBrowse.Enabled = False
                Button3.Enabled = False
                cbModel.Enabled = False

                ' The pattern used throughout: choose the write pipe, send the packet for
                ' CommandVal, then choose the read pipe and read the reply into m_buffer. Each
                ' reply replaces the one before it.
                If activePage.SetPipeListView(2) Then 'write
                    CommandVal = FlashManufacturer
                    UsbReadWrite(False)
                End If
                If activePage.SetPipeListView(1) Then 'read
                    UsbReadWrite(True)
                End If
                If activePage.SetPipeListView(2) Then 'write
                    CommandVal = FlashID
                    UsbReadWrite(False)
                End If
                If activePage.SetPipeListView(1) Then 'read
                    UsbReadWrite(True)
                End If

                ' Erase steps 0 to 3 start at 0x8000, 0xA000, 0xC000 and 0xE000; later steps
                ' go one 64 KB block at a time from 0x10000. For FileSize 0x110000 the maximum
                ' is 16 + 3 = 19, the step that erases the image's last block at 0x100000.
                ProgressBar1.Maximum = ((FileSize - &H10000) / &H10000) + 3
                ProgressBar1.Minimum = 0
                DownLoadCtr = 0
                ' The erase phase starts on the next tick, with the erase length fixed at FileSize
                ' - 0x8000.
                DownLoadStatus = FlashErase
                BuffCtr = &H8000
                SetFlashSize = FileSize - &H8000

            Case (FlashErase)
                ' Runs one erase step per tick for DownLoadCtr from 0 to Maximum inclusive. For
                ' FileSize 0x110000, that is 20 steps.
                If (DownLoadCtr <= ProgressBar1.Maximum) Then
                    If DownLoadCtr <= 3 Then
                        ProgressBar1.Value = DownLoadCtr
                        ProgressBar1.Refresh()
                        ' Steps 0 to 3 move in 0x2000 strides from 0x8000.
                        BuffCtr = (&H2000 * (DownLoadCtr)) + &H8000
                        EraseData()
                    Else
                        ProgressBar1.Value = DownLoadCtr
                        ProgressBar1.Refresh()
                        ' From step 4 on, the address is a whole 64 KB block: step 4 is 0x10000,
                        ' step 5 is 0x20000.
                        BuffCtr = &H10000 * (DownLoadCtr - 3)
                        EraseData()
                    End If
                    DownLoadCtr = DownLoadCtr + 1
                Else
                    ' One unit per download packet, five per 0x100 bytes. For FileSize 0x110000,
                    ' that is 0x1080 * 5 = 21120.
                    ProgressBar1.Maximum = ((FileSize - &H8000) / &H100) * 5
                    ProgressBar1.Minimum = 0
                    BuffCtr = &H8000  'set file counter

                    ' Before downloading, the device is given the start address 0x8000 and the
                    ' length FileSize - 0x8000.
                    If activePage.SetPipeListView(2) Then 'Set address to starting point @ 0x8000
                        CommandVal = StartAddr
                        UsbReadWrite(False)
                    End If
                    If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                        UsbReadWrite(True)
                    End If

                    If activePage.SetPipeListView(2) Then
                        SetFlashSize = FileSize - &H8000
                        CommandVal = FlashSize
                        UsbReadWrite(False)
                    End If
                    If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                        UsbReadWrite(True)
                    End If

                    ' Download offsets start at 0x8000 and the packet cycle starts at its first
                    ' long packet.
                    DownLoadCtr = &H8000
                    DownLoadStatus = FlashDownload
                    DownLoadSizeCtr = 1
                    ProgressBarCtr = 0
                End If

            Case (FlashDownload)
                ' Loops until the offset passes FileSize - 1. Because FileSize is a multiple of
                ' 0x100 and each five-packet cycle covers 0x100, the last packet ends exactly at
                ' FileSize.
                If (DownLoadCtr >= &H8000) And (DownLoadCtr <= (FileSize - 1)) Then
                    ' The fifth packet of each cycle carries 0x20 bytes and the others carry 0x38,
                    ' so the cycle sums to 0x100.
                    If DownLoadSizeCtr = 5 Then
                        DownLoadSize = &H20
                    Else
                        DownLoadSize = &H38
                    End If
                    ' GetImageInput copies the payload from Buff starting at BuffCtr.
                    BuffCtr = DownLoadCtr

                    If activePage.SetPipeListView(2) Then
                        CommandVal = FlashDownload
                        UsbReadWrite(False)
                    End If
                    If activePage.SetPipeListView(1) Then 'empty data because USB must first clean
                        UsbReadWrite(True)
                    End If

                    ' Clamps the bar so that its value never goes above the maximum set when the
                    ' erase phase ended.
                    If (ProgressBarCtr <= ((FileSize - &H8000) / &H100) * 5) Then
                        ProgressBar1.Value = ProgressBarCtr
                    Else
                        ProgressBar1.Value = ((FileSize - &H8000) / &H100) * 5
                    End If

                    ' Moves past the bytes just sent.
                    DownLoadCtr = DownLoadCtr + DownLoadSize
                    Me.Refresh()
                    ProgressBarCtr = ProgressBarCtr + 1
                    DownLoadSizeCtr = DownLoadSizeCtr + 1
                    If (DownLoadSizeCtr > 5) Then
                        DownLoadSizeCtr = 1
                    End If
                Else
                    ' The next tick runs verification.
                    DownLoadStatus = FlashCheckSum
                End If

            Case (FlashCheckSum)
                tbStatus.Text = "Verifying Checksum ."
                tbStatus.Refresh()

                If activePage.SetPipeListView(2) Then
                    ' Verification covers the same range as FileCheckSum: start 0x8000 and length
                    ' MaxSize - 0x8000, which leaves out the zero padding.
                    BuffCtr = &H8000  'set file counter
                    CommandVal = StartAddr
                    UsbReadWrite(False)
                End If
                'toggle read
                If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                    UsbReadWrite(True)
                End If

                If activePage.SetPipeListView(2) Then
                    SetFlashSize = MaxSize - &H8000
                    CommandVal = FlashSize
                    UsbReadWrite(False)
                End If
                If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                    UsbReadWrite(True)
                End If

                ' The FlashCheckSum command, then ReturnCheckSum, whose read reply carries the
                ' sum.
                If activePage.SetPipeListView(2) Then
                    CommandVal = FlashCheckSum
                    UsbReadWrite(False)
                End If
                If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                    UsbReadWrite(True)
                End If

                If activePage.SetPipeListView(2) Then
                    CommandVal = ReturnCheckSum
                    UsbReadWrite(False)
                End If
                If activePage.SetPipeListView(1) Then 'empty data because USB must read first
                    UsbReadWrite(True)
                End If

                Dim USBHex0 As Long
                Dim USBHex1 As Long
                Dim USBHex2 As Long
                Dim iUSBHex As Long = 0
                USBHex0 = m_buffer(16)
                USBHex1 = m_buffer(15)
                USBHex2 = m_buffer(14)
                ' Bytes 13 to 16 of the reply form a little-endian 32-bit value, with m_buffer(13)
                ' lowest. For example, 34 12 00 00 gives 0x1234.
                iUSBHex = (USBHex0 * &H1000000) + (USBHex1 * &H10000) + (USBHex2 * &H100) + (m_buffer(13))
                If iUSBHex = FileCheckSum Then
                    tbStatus.Text = "Download complete ."

                    ' The timer is stopped while the modal box is up. Otherwise ticks could fire
                    ' during the box and run this state again, because DownLoadStatus is still
                    ' FlashCheckSum.
                    Timer1.Enabled = False

                    Dim updateSuccessTitle As String = "Update Successful"
                    Dim updateSuccessMsg As String = "Update successful." & vbCrLf & vbCrLf & "Unplug projector power cord and USB cable."
                    Dim powerOff As MsgBoxResult
                    powerOff = MsgBox(updateSuccessMsg, MsgBoxStyle.Information, updateSuccessTitle)
                    If (powerOff = MsgBoxResult.Yes) Then
                        End
                    End If

                    Timer1.Enabled = True
                Else
                    tbStatus.Text = "Checksum Error ."
                End If

                ' Runs on a match and on a mismatch alike. Controls return and state 0 makes later
                ' ticks idle until Start is pressed again.
                btStart.Enabled = True
                btBrowse.Enabled = True
                Button3.Enabled = True
                cbModel.Enabled = True
                UpdatePipeButtons(activePage)
                DownLoadStatus = 0
        End Select
    End Sub

    Public Sub UsbReadWrite(ByVal fRead As Boolean)
        Dim DeviceTabPage As DeviceTabPage
        DeviceTabPage = GetActiveTab()

        ' Uses whichever pipe SetPipeListView last selected on the active tab.
        Dim Pipe As BAKER_Pipe = DeviceTabPage.GetActivePipe
        Dim tCount As UInt32 = 0
        Dim tData() As Byte = Nothing
        Dim buffer(7) As Byte
        Dim dwOptions As UInt32 = 0
        Dim BytesTransferredSync As UInt32
        Dim TransferTime As UInt32 = TIME_OUT

        If fRead Then
            ' A read asks for 20 bytes into a fresh array, which then becomes m_buffer.
            tCount = 20
            ReDim tData(20) ' read 20 bytes
        Else
            ' A write sends the packet GetImageInput builds for the current CommandVal.
            If (GetImageInput(tCount, tData) = False) Then Exit Sub
        End If

        BytesTransferredSync = 0
        ' Synchronous: the call returns only after the transfer finishes or TIME_OUT expires, so
        ' each reply is in hand before the next command.
        Pipe.UsbPipeTransfer(fRead, dwOptions, tData, tCount, BytesTransferredSync, buffer, TransferTime)

        If fRead Then
            ' m_buffer now refers to the reply. The next write's ReDim in GetImageInput gives it a
            ' new array.
            m_buffer = tData
        End If

    End Sub

    ''' <summary>
    ''' Turns two hex characters into a value from 0 to 255, with the first character as the high
    ''' nibble. For example, "3F" gives 3 * 16 + 15 = 63. Upper-case A to F are mapped explicitly,
    ''' which matches the output of Hex(); digits go through VB's string-to-Byte conversion.
    ''' </summary>
    Function GetHexChar(ByVal line As String) As Integer
        Dim temp1, temp2 As Byte
        If Mid(line, 1, 1) >= "A" And Mid(line, 1, 1) <= "F" Then
            If Mid(line, 1, 1) = "A" Then
                temp1 = 10
            End If
            If Mid(line, 1, 1) = "B" Then
                temp1 = 11
            End If
            If Mid(line, 1, 1) = "C" Then
                temp1 = 12
            End If
            If Mid(line, 1, 1) = "D" Then
                temp1 = 13
            End If
            If Mid(line, 1, 1) = "E" Then
                temp1 = 14
            End If
            If Mid(line, 1, 1) = "F" Then
                temp1 = 15
            End If
        Else
            temp1 = Mid(line, 1, 1)
        End If
        If Mid(line, 2, 1) >= "A" And Mid(line, 2, 1) <= "F" Then
            If Mid(line, 2, 1) = "A" Then
                temp2 = 10
            End If
            If Mid(line, 2, 1) = "B" Then
                temp2 = 11
            End If
            If Mid(line, 2, 1) = "C" Then
                temp2 = 12
            End If
            If Mid(line, 2, 1) = "D" Then
                temp2 = 13
            End If
            If Mid(line, 2, 1) = "E" Then
                temp2 = 14
            End If
            If Mid(line, 2, 1) = "F" Then
                temp2 = 15
            End If
        Else
            temp2 = Mid(line, 2, 1)
        End If
        GetHexChar = (temp1 * 16) + temp2
    End Function

    ''' <summary>
    ''' Builds the packet for CommandVal in m_buffer and returns it through both ByRef arguments.
    ''' The caller then writes exactly dwBuffSize bytes of it.
    ''' </summary>
    Function GetImageInput(ByRef dwBuffSize As UInt32, ByRef buffer() As Byte) As Boolean
        Dim SumCheck As Long
        Dim DownLoadAddress As Long
        Dim ctr As Long
        Dim ByteVal As Long
        Dim s1 As String
        Dim stemp As String
        ' Packet length per command, indexed by CommandVal. For example, StartAddr (3) gives 0xB,
        ' which is 11 bytes at indices 0 to 10.
        Dim Cmd() As Byte = {9, 9, 9, &HB, 9, 9, &HB, &H28, 9, 9, &HC, &HC, &HC}
        If CommandVal < &HD Then 'for command other than SendData
            If CommandVal = FlashDownload Then
                ' Download packets are 7 header bytes, the payload and 1 checksum byte: 0x38 + 8 =
                ' 64 bytes or 0x20 + 8 = 40 bytes.
                dwSize = DownLoadSize + 8
            Else
                dwSize = Cmd(CommandVal)
            End If

            If dwSize > 0 Then
                ' A new array of exactly dwSize bytes is made for each packet, so a reply left in
                ' m_buffer is never changed.
                ReDim m_buffer(dwSize - 1)
            End If

            Select Case (CommandVal)

                'Command Type 00 - Read Status Command
                Case ReadStatus
                    m_buffer(0) = &H4
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H0
                    m_buffer(7) = &H1
                    m_buffer(8) = &H4C

                'Command Type 01 - Unlock (1st Byte)
                Case UnlockFirst
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H20
                    m_buffer(7) = &HA5
                    m_buffer(8) = &H10

                'Command Type 02 - Unlock (2nd Byte)
                Case UnlockSecond
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H20
                    m_buffer(7) = &H5A
                    m_buffer(8) = &HC5

                'Command Type 03 - Set Start Address
                Case StartAddr
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H5
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H29

                    ' The address is written as six hex digits. Characters 1-2 go to index 9, 3-4
                    ' to index 8 and 5-6 to index 7, so byte 7 is the lowest. For example, 0x8000
                    ' gives "008000": bytes 7, 8 and 9 are 0x00, 0x80 and 0x00.
                    s1 = Hex(BuffCtr)
                    stemp = Len(s1)
                    If stemp < 6 Then
                        For ctr = stemp To 5 Step 1
                            s1 = "0" + s1
                        Next ctr
                    End If
                    ByteVal = 0
                    For ctr = 9 To 7 Step -1
                        m_buffer(ctr) = GetHexChar(Mid(s1, ByteVal + 1, 2))
                        ByteVal = ByteVal + 2
                    Next ctr

                    ' The check byte is the low 8 bits of the sum of bytes 1 to 9, with byte 0
                    ' left out. For address 0x8000 the sum is 0x76 + 0x80 = 0xF6, so byte 10 is
                    ' 0xF6.
                    SumCheck = 0
                    For ctr = 1 To 9 Step 1
                        SumCheck = SumCheck + m_buffer(ctr)
                    Next ctr
                    stemp = Hex(SumCheck)
                    m_buffer(10) = GetHexChar(Microsoft.VisualBasic.Right(stemp, 2))

                'Command Type 04 - Erases Flash in multiples of 64Kbyte blocks
                Case FlashErase

                    ' Shows the address of the current erase step, set by Timer1_Tick before
                    ' EraseData.
                    tbStatus.Text = "Erasing Address 0x" & Hex(BuffCtr) & " ."
                    tbStatus.Refresh()

                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H28
                    m_buffer(7) = &H1
                    m_buffer(8) = &H74

                'Command Type 05 - Read Flash (Selecting FlashMode)
                Case ProgramMode
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H30
                    m_buffer(7) = &H1
                    m_buffer(8) = &H7C

                'Command Type 06 - Selecting Flash Size for Download 
                Case FlashSize

                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H5
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H2C

                    ' Same three-byte little-endian encoding as the start address. For example,
                    ' 0x108000 gives bytes 7, 8 and 9 of 0x00, 0x80 and 0x10. Lengths up to
                    ' 0x400000 - 0x8000 fit in six digits.
                    s1 = Hex(SetFlashSize)
                    stemp = Len(s1)
                    If stemp < 6 Then
                        For ctr = stemp To 5 Step 1
                            s1 = "0" + s1
                        Next ctr
                    End If
                    ByteVal = 0
                    For ctr = 9 To 7 Step -1
                        m_buffer(ctr) = GetHexChar(Mid(s1, ByteVal + 1, 2))
                        ByteVal = ByteVal + 2
                    Next ctr

                    SumCheck = 0
                    For ctr = 1 To 9 Step 1
                        SumCheck = SumCheck + m_buffer(ctr)
                    Next ctr
                    stemp = Hex(SumCheck)
                    m_buffer(10) = GetHexChar(Microsoft.VisualBasic.Right(stemp, 2))

                'CommandType Command 0C - Get Flash ID
                Case FlashID
                    m_buffer(0) = &H4
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H6
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H3
                    m_buffer(7) = &HA
                    m_buffer(8) = &H0
                    m_buffer(9) = &H15
                    m_buffer(10) = &HD
                    m_buffer(11) = &H7D

                'CommandType Command 0A - Get Flash Manufacturer
                Case FlashManufacturer
                    m_buffer(0) = &H4
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H6
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H3
                    m_buffer(7) = &HA
                    m_buffer(8) = &H0
                    m_buffer(9) = &H15
                    m_buffer(10) = &HC
                    m_buffer(11) = &H7C

                'Command Type 07 - Add on Checksum
                Case FlashDownload

                    ' Shows the image offset reached, counted from 0x8000.
                    tbStatus.Text = "Downloaded 0x" & Hex(BuffCtr - &H8000) & " bytes."
                    tbStatus.Refresh()

                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    ' Byte 3 is the payload length plus 2: 0x22 for a 0x20-byte payload and 0x3A
                    ' for a 0x38-byte payload.
                    If DownLoadSizeCtr = 5 Then
                        m_buffer(3) = &H22
                        m_buffer(4) = &H0
                    Else
                        m_buffer(3) = &H3A
                        m_buffer(4) = &H0
                    End If
                    m_buffer(5) = &H34
                    m_buffer(6) = &H25
                    ' The sum starts with header bytes 1 to 6; each payload byte is added as it is
                    ' copied.
                    SumCheck = 0
                    For ctr = 1 To 6 Step 1
                        SumCheck = SumCheck + m_buffer(ctr)
                    Next ctr
                    DownLoadAddress = 7
                    ctr = BuffCtr
                    ' Copies DownLoadSize bytes from Buff, starting at BuffCtr, into indices 7
                    ' onward.
                    Do Until ctr > (BuffCtr + DownLoadSize - 1)
                        m_buffer(DownLoadAddress) = Buff(ctr)
                        SumCheck = SumCheck + m_buffer(DownLoadAddress)
                        DownLoadAddress = DownLoadAddress + 1
                        ctr = ctr + 1
                    Loop

                    stemp = Hex(SumCheck)
                    ' DownLoadAddress is now 7 + DownLoadSize, the last index of the packet, and
                    ' receives the low byte of the sum.
                    m_buffer(DownLoadAddress) = GetHexChar(Microsoft.VisualBasic.Right(stemp, 2))

                'Command Type 09 - Get Flash Type 
                Case FlashType
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H2F
                    m_buffer(7) = &H1
                    m_buffer(8) = &H7B

                'Command Type 08 - Verify Download
                Case FlashCheckSum
                    m_buffer(0) = &H2
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H3
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H26
                    m_buffer(7) = &H1
                    m_buffer(8) = &H72

                'Ret CheckSum
                Case ReturnCheckSum
                    m_buffer(0) = &H4
                    m_buffer(1) = &H14
                    m_buffer(2) = &H0
                    m_buffer(3) = &H6
                    m_buffer(4) = &H0
                    m_buffer(5) = &H34
                    m_buffer(6) = &H3
                    m_buffer(7) = &HA
                    m_buffer(8) = &H0
                    m_buffer(9) = &H15
                    m_buffer(10) = &H0
                    m_buffer(11) = &H70

            End Select
            dwBuffSize = dwSize
            ' Returns a reference to m_buffer itself, not a copy.
            buffer = m_buffer
        End If
        ' Commands that build no packet still return True; dwBuffSize and buffer are then left as
        ' the caller passed them.
        Return True
    End Function


    ''' <summary>
    ''' One erase step: send BuffCtr as the start address, SetFlashSize as the length, then the
    ''' erase command, reading the reply after each. Timer1_Tick sets BuffCtr before each call.
    ''' </summary>
    Private Sub EraseData()
        Dim activePage As DeviceTabPage
        activePage = GetActiveTab()

        If activePage.SetPipeListView(2) Then 'write
            CommandVal = StartAddr
            UsbReadWrite(False)
        End If
        If activePage.SetPipeListView(1) Then 'read
            UsbReadWrite(True)
        End If
        If activePage.SetPipeListView(2) Then 'write
            CommandVal = FlashSize
            UsbReadWrite(False)
        End If
        If activePage.SetPipeListView(1) Then 'read
            UsbReadWrite(True)
        End If
        If activePage.SetPipeListView(2) Then 'write
            CommandVal = FlashErase
            UsbReadWrite(False)
        End If
        If activePage.SetPipeListView(1) Then 'read
            UsbReadWrite(True)
        End If
    End Sub

#End Region

End Class
