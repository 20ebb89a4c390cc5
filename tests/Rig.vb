Imports System.Reflection
Imports baker_diag

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as a user meets it: the main form shown, with its own USB folder for the
''' stand-in bus, and the next modal dialogs answered in turn.
''' </summary>
Public Class Rig
    Implements IDisposable

    Public ReadOnly Usb As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Form As baker
    Public ReadOnly Dialogs As New List(Of Form)
    Private ReadOnly answers As New Queue(Of Action(Of Form))
    Private answered As Form
    Private ReadOnly images As New List(Of String)
    Private WithEvents answerTimer As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}

    Public Sub New(ParamArray projectors() As String)
        Directory.CreateDirectory(Usb)
        Environment.SetEnvironmentVariable("WDAPI_STUB_USB", Usb)
        For Each name As String In projectors
            Plug(name)
        Next
        Form = New baker
        Form.Show()
        WaitFor(Function() Form.tabDevices.TabCount = projectors.Length)
    End Sub

    Public Sub Plug(ByVal name As String)
        File.WriteAllText(Path.Combine(Usb, name), "")
    End Sub

    Public Sub Unplug(ByVal name As String)
        File.Delete(Path.Combine(Usb, name))
    End Sub

    ' Pumps the form's messages until the condition holds; fails after the seconds given.
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Date.Now < deadline, "timed out")
            Application.DoEvents()
        Loop
    End Sub

    ' The next modal dialogs get these answers, in turn.
    Public Sub Answer(ParamArray actions() As Action(Of Form))
        For Each action In actions
            answers.Enqueue(action)
        Next
    End Sub

    Private Sub answerTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles answerTimer.Tick
        Dim dlg As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If dlg Is Nothing OrElse dlg Is answered OrElse answers.Count = 0 Then Exit Sub
        ' A dialog can be shown again: it is answered again once it was hidden.
        answered = dlg
        AddHandler dlg.VisibleChanged, Sub() answered = Nothing
        Dialogs.Add(dlg)
        answers.Dequeue()(dlg)
    End Sub

    Public Shared Sub Accept(ByVal dlg As Form)
        DirectCast(dlg.AcceptButton, Button).PerformClick()
    End Sub

    Public Shared Sub Cancel(ByVal dlg As Form)
        DirectCast(dlg.CancelButton, Button).PerformClick()
    End Sub

    ' Picks a file in the open-file dialog.
    Public Shared Function OpenFile(ByVal fileName As String) As Action(Of Form)
        Return Sub(dlg)
                   dlg.Controls.Cast(Of Control).Last(Function(c) c.GetType() Is GetType(ComboBox)).Text = fileName
                   Accept(dlg)
               End Sub
    End Function

    ' Types into the boxes of a FormTransfers dialog, the setup packet's where there is one, and
    ' presses OK.
    Public Shared Function Transfer(ByVal input As String, Optional ByVal setup As String = "") As Action(Of Form)
        Return Sub(dlg)
                   Dim boxes = dlg.Controls.OfType(Of TextBox)().ToList()
                   boxes(0).Text = input
                   If boxes.Count > 1 Then boxes(1).Text = setup
                   Accept(dlg)
               End Sub
    End Function

    ' Picks a pipe in the active device tab's list, as the user does.
    Public Function Choose(ByVal index As Integer) As DeviceTabPage
        Dim tab As DeviceTabPage = Form.GetActiveTab()
        tab.lvPipes.Items(index).Selected = True
        Return tab
    End Function

    ' A private field of the form, read or set.
    Public Property Field(ByVal name As String) As Object
        Get
            Return GetType(baker).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
        End Get
        Set(ByVal value As Object)
            GetType(baker).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
        End Set
    End Property

    ' Writes an image of the given size, byte i being i * 7 mod 251, and returns its path.
    Public Function Image(ByVal size As Integer) As String
        Dim bytes(size - 1) As Byte
        For i As Integer = 0 To size - 1
            bytes(i) = CByte(i * 7L Mod 251)
        Next
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".img")
        File.WriteAllBytes(fileName, bytes)
        images.Add(fileName)
        Return fileName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Lets completions still on their way reach the form before it closes.
        Dim drained As Date = Date.Now.AddMilliseconds(300)
        WaitFor(Function() Date.Now > drained)
        answerTimer.Dispose()
        If Not Form.IsDisposed Then Form.btExit.PerformClick()
        Directory.Delete(Usb, True)
        images.ForEach(AddressOf File.Delete)
        For Each dlg As Form In Dialogs
            dlg.Dispose()
        Next
    End Sub
End Class
