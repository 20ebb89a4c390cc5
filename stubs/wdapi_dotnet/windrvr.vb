' Stand-in for WinDriver's .NET API (namespace Jungo.wdapi_dotnet) and its kernel driver
' windrvr6, which can't be had here. It offers the few calls that baker_lib makes, named after
' the WinDriver USB API's, and a simulated USB bus: each file in the folder named by the
' environment variable WDAPI_STUB_USB is one plugged-in projector (Projector.vb). The licence
' string is handed on as it is; nothing here checks or grants a licence.

Public Module windrvr
    Public Const WD_STATUS_SUCCESS As UInt32 = 0
    Public Const WD_WINDRIVER_STATUS_ERROR As UInt32 = &H20000000UI
    Public Const WD_TIME_OUT_EXPIRED As UInt32 = &H20000001UI
    Public Const WD_INVALID_PARAMETER As UInt32 = &H20000002UI

    Public Delegate Sub D_WDU_DEVICE_CALLBACK(ByVal hDevice As WDU_DEVICE)

    ' Starts watching the bus; the callbacks come from the bus's own thread.
    Public Function WDU_Init(ByRef hDriver As WDU_DRIVER, ByVal vendorId As UInt16, ByVal productId As UInt16, ByVal attachCb As D_WDU_DEVICE_CALLBACK, ByVal detachCb As D_WDU_DEVICE_CALLBACK, ByVal driverName As String, ByVal license As String) As UInt32
        hDriver = New WDU_DRIVER(vendorId, productId, attachCb, detachCb)
        Return WD_STATUS_SUCCESS
    End Function

    Public Function WDU_Transfer(ByVal hDevice As WDU_DEVICE, ByVal pipeNum As UInt32, ByVal fRead As Boolean, ByVal options As UInt32, ByVal buffer() As Byte, ByVal size As UInt32, ByRef transferred As UInt32, ByVal setupPacket() As Byte, ByVal timeout As UInt32) As UInt32
        Return hDevice.Transfer(pipeNum, fRead, buffer, size, transferred, setupPacket, timeout)
    End Function

    Public Function WDU_HaltTransfer(ByVal hDevice As WDU_DEVICE, ByVal pipeNum As UInt32) As UInt32
        hDevice.Halt(pipeNum)
        Return WD_STATUS_SUCCESS
    End Function

    Public Function WDU_ResetPipe(ByVal hDevice As WDU_DEVICE, ByVal pipeNum As UInt32) As UInt32
        hDevice.Reset(pipeNum)
        Return WD_STATUS_SUCCESS
    End Function

    Public Function WDU_SetInterface(ByVal hDevice As WDU_DEVICE, ByVal iface As UInt32, ByVal altSetting As UInt32) As UInt32
        Return hDevice.SetInterface(iface, altSetting)
    End Function

    ' Stops the bus's callbacks, then ends every pending transfer and waits for it.
    Public Sub WDU_Uninit(ByVal hDriver As WDU_DRIVER)
        hDriver.Stop()
    End Sub
End Module

Public Class utils
    Public Shared Function Stat2Str(ByVal status As UInt32) As String
        Select Case status
            Case WD_STATUS_SUCCESS : Return "Success"
            Case WD_WINDRIVER_STATUS_ERROR : Return "Transfer halted or device error"
            Case WD_TIME_OUT_EXPIRED : Return "Time-out expired"
            Case WD_INVALID_PARAMETER : Return "Invalid parameter"
        End Select
        Return "Unrecognized error code"
    End Function
End Class

' The driver's session: it polls the WDAPI_STUB_USB folder on its own thread. A new file
' attaches a projector, a deleted file detaches it. Vendor or product id 0 matches any device.
Public Class WDU_DRIVER
    Private ReadOnly attached As New Dictionary(Of String, WDU_DEVICE)
    Private fStopped As Boolean

    Friend Sub New(ByVal vendorId As UInt16, ByVal productId As UInt16, ByVal attachCb As D_WDU_DEVICE_CALLBACK, ByVal detachCb As D_WDU_DEVICE_CALLBACK)
        Dim bus As New Thread(
            Sub()
                Dim folder As String = Environment.GetEnvironmentVariable("WDAPI_STUB_USB")
                Do
                    ' Like a real bus, it takes a moment to see a device: no callback comes
                    ' while the caller is still starting up.
                    Thread.Sleep(100)
                    If fStopped Then Exit Do
                    Dim files As New List(Of String)
                    If folder <> "" AndAlso Directory.Exists(folder) Then files.AddRange(Directory.GetFiles(folder))
                    For Each file As String In files
                        If Not attached.ContainsKey(file) AndAlso (vendorId = 0 OrElse vendorId = WDU_DEVICE.VendorId) AndAlso (productId = 0 OrElse productId = WDU_DEVICE.ProductId) Then
                            Dim hDevice As New WDU_DEVICE
                            SyncLock attached
                                attached.Add(file, hDevice)
                            End SyncLock
                            If Not fStopped Then attachCb(hDevice)
                        End If
                    Next
                    For Each file As String In New List(Of String)(attached.Keys)
                        If Not files.Contains(file) Then
                            Dim hDevice As WDU_DEVICE = attached(file)
                            SyncLock attached
                                attached.Remove(file)
                            End SyncLock
                            If Not fStopped Then detachCb(hDevice)
                        End If
                    Next
                Loop
            End Sub)
        bus.IsBackground = True
        bus.Start()
    End Sub

    Friend Sub [Stop]()
        fStopped = True
        SyncLock attached
            For Each hDevice As WDU_DEVICE In attached.Values
                hDevice.Close()
            Next
        End SyncLock
    End Sub
End Class
