Imports baker_diag

Public Class WizardTests
    <Fact>
    Public Sub StartDownloadsAndVerifiesThroughTheProjector()
        Using rig As New Rig("projector")
            Dim f As baker = rig.Form
            f.cbModel.SelectedIndex = 1
            rig.Answer(Rig.OpenFile(rig.Image(&H104000)))
            f.btBrowse.PerformClick()
            Assert.True(f.btStart.Enabled)
            Dim sw = Diagnostics.Stopwatch.StartNew()
            rig.Answer(AddressOf Rig.Accept, AddressOf Rig.Accept)
            f.btStart.PerformClick()
            rig.WaitFor(Function() f.tbStatus.Text.EndsWith(" .") AndAlso f.btStart.Enabled, 600)
            Console.WriteLine("download s " & sw.Elapsed.TotalSeconds)
            Assert.Equal("Download complete .", f.tbStatus.Text)
        End Using
    End Sub
End Class
