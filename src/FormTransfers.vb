''' <summary>
''' Asks for a pipe transfer: a byte count to read or the data to write, and for the control
''' pipe its 8 setup bytes, all in hex. Its dialog is built when GetInput shows it, so one that
''' is never shown holds no window or drawing objects.
''' </summary>
Public Class FormTransfers
    Private ReadOnly fRead As Boolean
    Private ReadOnly isControlPipe As Boolean

    Public Sub New(ByVal fRead As Boolean, ByVal isControlPipe As Boolean)
        Me.fRead = fRead
        Me.isControlPipe = isControlPipe
    End Sub

    ' A labelled text box on the dialog, the label at top.
    Private Shared Function AddField(ByVal dlg As Form, ByVal text As String, ByVal top As Integer) As TextBox
        Dim lbl As New Label
        lbl.Text = text
        lbl.SetBounds(12, top, 300, 18)
        Dim txt As New TextBox
        txt.SetBounds(12, top + 20, 300, 20)
        dlg.Controls.Add(lbl)
        dlg.Controls.Add(txt)
        Return txt
    End Function

    ''' <summary>
    ''' Shows the dialog until what was typed is good hex or Cancel is chosen; False on Cancel.
    ''' A read gets a buffer of the count asked, a write the bytes typed.
    ''' </summary>
    Public Function GetInput(ByRef dwSize As UInt32, ByRef data() As Byte, ByRef setupPacket() As Byte) As Boolean
        Using dlg As New Form
            Dim txtInput As TextBox = AddField(dlg, If(fRead, "Number of bytes to read (hex):", "Data to write (hex bytes, e.g. 02 14 00):"), 12)
            Dim txtSetup As TextBox = If(isControlPipe, AddField(dlg, "Setup packet (8 hex bytes):", 60), Nothing)
            LayOutDialog(dlg, If(fRead, "Read From Pipe", "Write To Pipe"), 324, 147, True)
            Do
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Dim setup() As Byte = If(isControlPipe, ParseHex(txtSetup.Text), Nothing)
                Dim bytes() As Byte = ParseHex(txtInput.Text)
                Dim count As UInt32
                Dim inputOK As Boolean = If(fRead, UInt32.TryParse(txtInput.Text.Trim, Globalization.NumberStyles.HexNumber, Nothing, count), bytes IsNot Nothing)
                If inputOK AndAlso Not (isControlPipe AndAlso (setup Is Nothing OrElse setup.Length <> 8)) Then
                    If fRead Then
                        dwSize = count
                        data = New Byte(CInt(count) - 1) {}
                    Else
                        dwSize = CUInt(bytes.Length)
                        data = bytes
                    End If
                    If isControlPipe Then setupPacket = setup
                    Return True
                End If
                MsgBox("Please fill in each field with hex digits" & If(isControlPipe, ", and 8 bytes for the setup packet.", "."), MsgBoxStyle.Exclamation, "Error")
            Loop
        End Using
    End Function

    ' The bytes of hex text such as "02 14 00" or "021400"; Nothing where it is empty or not hex.
    Private Shared Function ParseHex(ByVal text As String) As Byte()
        Dim digits As String = text.Replace(" ", "")
        If digits = "" OrElse digits.Length Mod 2 = 1 Then Return Nothing
        Dim bytes(digits.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            If Not Byte.TryParse(digits.Substring(2 * i, 2), Globalization.NumberStyles.HexNumber, Nothing, bytes(i)) Then Return Nothing
        Next
        Return bytes
    End Function
End Class
