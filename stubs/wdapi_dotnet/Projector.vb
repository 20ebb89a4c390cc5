' Stand-in for the projector on the stand-in USB bus (see windrvr.vb): a simulated device, not
' a real one. It has one interface with two alternate settings: 0, active at attach, with a bulk
' IN pipe 0x81 and a bulk OUT pipe 0x02 of 64-byte packets, and 1 with no endpoints. Each packet
' written to 0x02 queues a 20-byte reply on 0x81, and the packets of the update protocol work on
' a flash of a 4 MB image and the 64 KB block after it.

Public Enum USB_PIPE_TYPE
    Control
    Bulk
End Enum

Public Enum WDU_DIR
    [In] = 1
    Out = 2
    InOut = 3
End Enum

Public Class WDU_PIPE_INFO
    Public dwNumber As UInt32
    Public type As USB_PIPE_TYPE
    Public direction As WDU_DIR
    Public dwMaximumPacketSize As UInt32
End Class

Public Class WDU_ALTERNATE_SETTING
    Public bAlternateSetting As Byte
    Public pPipes() As WDU_PIPE_INFO
End Class

Public Class WDU_INTERFACE
    Public bInterfaceNumber As Byte
    Public pAlternateSettings() As WDU_ALTERNATE_SETTING
    Public pActiveAltSetting As WDU_ALTERNATE_SETTING
End Class

Public Class WDU_DEVICE
    Private Const PIPE_IN As UInt32 = &H81
    Private Const FLASH_SIZE As Integer = &H410000

    Public Const VendorId As UInt16 = &H1234
    Public Const ProductId As UInt16 = &H5678
    Public ReadOnly pControlPipe As New WDU_PIPE_INFO With {.dwNumber = 0, .type = USB_PIPE_TYPE.Control, .direction = WDU_DIR.InOut, .dwMaximumPacketSize = 64}
    Public ReadOnly pInterfaces() As WDU_INTERFACE

    Private ReadOnly flash(FLASH_SIZE - 1) As Byte
    Private ReadOnly replies As New Queue(Of Byte())
    Private address, length As Integer
    Private sum As Long
    Private haltCount, pending As Integer
    Private fClosed As Boolean

    Friend Sub New()
        Dim bulkIn As New WDU_PIPE_INFO With {.dwNumber = PIPE_IN, .type = USB_PIPE_TYPE.Bulk, .direction = WDU_DIR.In, .dwMaximumPacketSize = 64}
        Dim bulkOut As New WDU_PIPE_INFO With {.dwNumber = &H2, .type = USB_PIPE_TYPE.Bulk, .direction = WDU_DIR.Out, .dwMaximumPacketSize = 64}
        Dim iface As New WDU_INTERFACE With {.bInterfaceNumber = 0, .pAlternateSettings = {
            New WDU_ALTERNATE_SETTING With {.bAlternateSetting = 0, .pPipes = {bulkIn, bulkOut}},
            New WDU_ALTERNATE_SETTING With {.bAlternateSetting = 1, .pPipes = {}}}}
        iface.pActiveAltSetting = iface.pAlternateSettings(0)
        pInterfaces = {iface}
        For i As Integer = 0 To FLASH_SIZE - 1
            flash(i) = &HFF
        Next
    End Sub

    Friend Function Transfer(ByVal pipeNum As UInt32, ByVal fRead As Boolean, ByVal buffer() As Byte, ByVal size As UInt32, ByRef transferred As UInt32, ByVal setupPacket() As Byte, ByVal timeout As UInt32) As UInt32
        transferred = 0
        If pipeNum = 0 Then
            ' GET_DESCRIPTOR of the device descriptor, cut to the length asked; other requests
            ' succeed with no data.
            If fRead AndAlso setupPacket(1) = 6 AndAlso setupPacket(3) = 1 Then
                Dim descriptor() As Byte = {18, 1, 0, 2, 0, 0, 0, 64, VendorId And &HFF, VendorId >> 8, ProductId And &HFF, ProductId >> 8, 0, 1, 0, 0, 0, 1}
                transferred = Math.Min(Math.Min(descriptor.Length, setupPacket(6) + 256 * setupPacket(7)), CInt(size))
                Array.Copy(descriptor, buffer, transferred)
            End If
            Return WD_STATUS_SUCCESS
        End If
        SyncLock Me
            If Not fRead Then
                Packet(buffer, CInt(size))
                transferred = size
                Return WD_STATUS_SUCCESS
            End If
            ' A read waits for a reply until its time-out, a halt or the driver's end.
            Dim halts As Integer = haltCount
            Dim deadline As Date = Date.Now.AddMilliseconds(timeout)
            pending += 1
            Try
                Do While replies.Count = 0
                    Dim timeLeft As TimeSpan = deadline - Date.Now
                    If halts <> haltCount OrElse fClosed Then Return WD_WINDRIVER_STATUS_ERROR
                    If timeLeft <= TimeSpan.Zero Then Return WD_TIME_OUT_EXPIRED
                    Monitor.Wait(Me, timeLeft)
                Loop
            Finally
                pending -= 1
                Monitor.PulseAll(Me)
            End Try
            Dim reply() As Byte = replies.Dequeue()
            transferred = Math.Min(reply.Length, CInt(size))
            Array.Copy(reply, buffer, transferred)
            Return WD_STATUS_SUCCESS
        End SyncLock
    End Function

    ' Works one packet of the update protocol and queues its reply.
    Private Sub Packet(ByVal data() As Byte, ByVal size As Integer)
        Dim reply(19) As Byte
        Try
            If data(0) = 2 Then
                Select Case data(6)
                    Case &H29 : address = data(7) + 256 * data(8) + 65536 * data(9)
                    Case &H2C : length = data(7) + 256 * data(8) + 65536 * data(9)
                    Case &H28
                        For i As Integer = address To Math.Min(address + &HFFFF, FLASH_SIZE - 1)
                            flash(i) = &HFF
                        Next
                    Case &H25
                        ' 7 header bytes, the data, then 1 checksum byte.
                        Array.Copy(data, 7, flash, address, size - 8)
                        address += size - 8
                    Case &H26
                        sum = 0
                        For i As Integer = address To address + length - 1
                            sum += flash(i)
                        Next
                End Select
            ElseIf data(0) = 4 AndAlso data(10) = 0 Then
                ' The return-checksum query: the sum in bytes 13 to 16, low byte first.
                For i As Integer = 0 To 3
                    reply(13 + i) = CByte((sum >> (8 * i)) And &HFF)
                Next
            End If
        Catch ex As IndexOutOfRangeException
            ' A packet too short or out of the flash's range is ignored, but still answered.
        End Try
        replies.Enqueue(reply)
        Monitor.PulseAll(Me)
    End Sub

    Friend Sub Halt(ByVal pipeNum As UInt32)
        SyncLock Me
            If pipeNum = PIPE_IN Then haltCount += 1
            Monitor.PulseAll(Me)
        End SyncLock
    End Sub

    ' Drops a reply not yet read.
    Friend Sub Reset(ByVal pipeNum As UInt32)
        SyncLock Me
            If pipeNum = PIPE_IN Then replies.Clear()
        End SyncLock
    End Sub

    Friend Function SetInterface(ByVal iface As UInt32, ByVal altSetting As UInt32) As UInt32
        If iface <> 0 OrElse altSetting > 1 Then Return WD_INVALID_PARAMETER
        pInterfaces(0).pActiveAltSetting = pInterfaces(0).pAlternateSettings(altSetting)
        Return WD_STATUS_SUCCESS
    End Function

    ' Ends every pending read and waits until none is left.
    Friend Sub Close()
        SyncLock Me
            fClosed = True
            Monitor.PulseAll(Me)
            Do While pending > 0
                Monitor.Wait(Me)
            Loop
        End SyncLock
    End Sub
End Class
