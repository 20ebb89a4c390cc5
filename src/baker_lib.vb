Imports Jungo.wdapi_dotnet

' The project's own USB device library, over WinDriver's .NET API: a device manager that keeps
' the attached devices, each device with its pipes, and the pipes' transfers.
Namespace Global.Jungo.baker_lib

    Public Delegate Sub D_USER_ATTACH_CALLBACK(ByVal pDev As BAKER_Device)
    Public Delegate Sub D_USER_DETACH_CALLBACK(ByVal pDev As BAKER_Device)
    Public Delegate Sub D_USER_TRANSFER_COMPLETION(ByVal pipe As BAKER_Pipe)

    ''' <summary>
    ''' Keeps the devices that match vendorId and productId. The callbacks come from the driver's
    ''' thread, after the device is counted in or out; detach hands on the object attach did.
    ''' </summary>
    Public Class BAKER_DeviceManager
        Implements IDisposable

        Private hDriver As WDU_DRIVER
        Private ReadOnly devices As New List(Of BAKER_Device)
        Private ReadOnly attachCb As D_USER_ATTACH_CALLBACK
        Private ReadOnly detachCb As D_USER_DETACH_CALLBACK

        Public Sub New(ByVal attachCb As D_USER_ATTACH_CALLBACK, ByVal detachCb As D_USER_DETACH_CALLBACK, ByVal vendorId As UInt16, ByVal productId As UInt16, ByVal driverName As String, ByVal licenseString As String)
            Me.attachCb = attachCb
            Me.detachCb = detachCb
            WDU_Init(hDriver, vendorId, productId, AddressOf DeviceAttach, AddressOf DeviceDetach, driverName, licenseString)
        End Sub

        Private Sub DeviceAttach(ByVal hDevice As WDU_DEVICE)
            Dim pDev As New BAKER_Device(hDevice)
            devices.Add(pDev)
            attachCb(pDev)
        End Sub

        Private Sub DeviceDetach(ByVal hDevice As WDU_DEVICE)
            Dim pDev As BAKER_Device = devices.Find(Function(d) d.hDevice Is hDevice)
            devices.Remove(pDev)
            detachCb(pDev)
        End Sub

        Public Function GetNumOfDevicesAttached() As Integer
            Return devices.Count
        End Function

        ' Ends the pending transfers and waits for them; no callback comes after it.
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each pDev As BAKER_Device In devices
                pDev.fClosed = True
            Next
            WDU_Uninit(hDriver)
        End Sub
    End Class

    ''' <summary>
    ''' An attached device: control pipe 0, then the pipes of its active alternate settings.
    ''' </summary>
    Public Class BAKER_Device
        Friend ReadOnly hDevice As WDU_DEVICE
        Friend fClosed As Boolean
        Private pipes As List(Of BAKER_Pipe)

        Friend Sub New(ByVal hDevice As WDU_DEVICE)
            Me.hDevice = hDevice
            CreatePipes()
        End Sub

        Private Sub CreatePipes()
            pipes = New List(Of BAKER_Pipe) From {New BAKER_Pipe(Me, hDevice.pControlPipe)}
            For Each iface As WDU_INTERFACE In hDevice.pInterfaces
                For Each info As WDU_PIPE_INFO In iface.pActiveAltSetting.pPipes
                    pipes.Add(New BAKER_Pipe(Me, info))
                Next
            Next
        End Sub

        Public Function GetPipes() As List(Of BAKER_Pipe)
            Return pipes
        End Function

        Public Function GetInterfaces() As WDU_INTERFACE()
            Return hDevice.pInterfaces
        End Function

        Public Function DeviceDescription() As String
            Return String.Format("VID 0x{0:X4} PID 0x{1:X4}", WDU_DEVICE.VendorId, WDU_DEVICE.ProductId)
        End Function

        Public Function GetNumOfAlternateSettingsTotal() As UInt32
            Dim total As UInt32 = 0
            For Each iface As WDU_INTERFACE In hDevice.pInterfaces
                total += CUInt(iface.pAlternateSettings.Length)
            Next
            Return total
        End Function

        Public Function IsDeviceTransferring() As Boolean
            Return pipes.Exists(Function(p) p.IsInUse)
        End Function

        ' On success the device's pipes become those of the new setting.
        Public Function ChangeAlternateSetting(ByVal dwInterface As UInt32, ByVal dwSetting As UInt32) As UInt32
            Dim status As UInt32 = WDU_SetInterface(hDevice, dwInterface, dwSetting)
            If status = WD_STATUS_SUCCESS Then CreatePipes()
            Return status
        End Function
    End Class

    ''' <summary>
    ''' One pipe of a device, with the state and result of its last transfer.
    ''' </summary>
    Public Class BAKER_Pipe
        Private ReadOnly pDev As BAKER_Device
        Private ReadOnly info As WDU_PIPE_INFO
        Private fInUse As Boolean
        Private fContiguous As Boolean
        Private fRead As Boolean
        Private dwStatus As UInt32
        Private pBuffer() As Byte
        Private dwBytesTransferred As UInt32

        Friend Sub New(ByVal pDev As BAKER_Device, ByVal info As WDU_PIPE_INFO)
            Me.pDev = pDev
            Me.info = info
        End Sub

        Public Function GetPipeInfo() As WDU_PIPE_INFO
            Return info
        End Function

        Public Function GetPipeNum() As UInt32
            Return info.dwNumber
        End Function

        Public Function IsPipeDirectionIn() As Boolean
            Return info.direction = WDU_DIR.In
        End Function

        Public Function IsPipeDirectionOut() As Boolean
            Return info.direction = WDU_DIR.Out
        End Function

        Public Function IsControlPipe() As Boolean
            Return info.type = USB_PIPE_TYPE.Control
        End Function

        Public Function IsInUse() As Boolean
            Return fInUse
        End Function

        Public Function IsContiguous() As Boolean
            Return fContiguous
        End Function

        Public Sub SetContiguous(ByVal fContiguous As Boolean)
            Me.fContiguous = fContiguous
        End Sub

        Public Function GetfRead() As Boolean
            Return fRead
        End Function

        Public Function GetTransferStatus() As UInt32
            Return dwStatus
        End Function

        Public Function GetBuffer() As Byte()
            Return pBuffer
        End Function

        Public Function GetBytesTransferred() As UInt32
            Return dwBytesTransferred
        End Function

        ' Synchronous: returns when the transfer is done, with its status.
        Public Function UsbPipeTransfer(ByVal fRead As Boolean, ByVal dwOptions As UInt32, ByVal buffer() As Byte, ByVal dwBufferSize As UInt32, ByRef dwBytesTransferred As UInt32, ByVal setupPacket() As Byte, ByVal dwTimeout As UInt32) As UInt32
            Me.fRead = fRead
            pBuffer = buffer
            dwStatus = WDU_Transfer(pDev.hDevice, GetPipeNum(), fRead, dwOptions, buffer, dwBufferSize, dwBytesTransferred, setupPacket, dwTimeout)
            Me.dwBytesTransferred = dwBytesTransferred
            Return dwStatus
        End Function

        ' Runs the transfer on a thread of its own, then calls completion there; the pipe is in
        ' use until then.
        Public Sub UsbPipeTransferAsync(ByVal fRead As Boolean, ByVal dwOptions As UInt32, ByVal buffer() As Byte, ByVal dwBufferSize As UInt32, ByVal dwTimeout As UInt32, ByVal completion As D_USER_TRANSFER_COMPLETION)
            fInUse = True
            StartThread(
                Sub()
                    UsbPipeTransfer(fRead, dwOptions, buffer, dwBufferSize, 0, Nothing, dwTimeout)
                    fInUse = False
                    If Not pDev.fClosed Then completion(Me)
                End Sub)
        End Sub

        ' Listens: reads one packet after another while the pipe is contiguous, calling
        ' completion after each read. It ends on the first failed read, which leaves the pipe
        ' out of use before its completion, and neither in use nor contiguous after it.
        Public Sub UsbPipeTransferAsync(ByVal fRead As Boolean, ByVal dwOptions As UInt32, ByVal dwTimeout As UInt32, ByVal completion As D_USER_TRANSFER_COMPLETION)
            fInUse = True
            StartThread(
                Sub()
                    Dim buffer(CInt(info.dwMaximumPacketSize) - 1) As Byte
                    Do
                        fInUse = UsbPipeTransfer(fRead, dwOptions, buffer, info.dwMaximumPacketSize, 0, Nothing, dwTimeout) = WD_STATUS_SUCCESS
                        If Not pDev.fClosed Then completion(Me)
                    Loop While fInUse AndAlso fContiguous
                    fInUse = False
                    fContiguous = False
                End Sub)
        End Sub

        Private Shared Sub StartThread(ByVal transfer As ThreadStart)
            Dim t As New Thread(transfer)
            t.IsBackground = True
            t.Start()
        End Sub

        Public Function HaltTransferOnPipe() As UInt32
            Return WDU_HaltTransfer(pDev.hDevice, GetPipeNum())
        End Function

        Public Function ResetPipe() As UInt32
            Return WDU_ResetPipe(pDev.hDevice, GetPipeNum())
        End Function
    End Class

End Namespace
