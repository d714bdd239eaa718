Public Class UpdaterTests
    <Fact>
    Public Sub StartShowsTheUpdaterAndKeepsScanning()
        Using updater As New Updater("/dev/ttyS0" & ControlChars.Tab & "ACPI\PNP0501\0")
            Threading.Thread.Sleep(1500)
            Assert.Equal("Updater firmware version: 30", updater.Shown(Function(f) f.LabelFWUpdateVer.Text))
            Assert.Equal("Please connect Galretra", updater.Shown(Function(f) f.LabelStatus.Text))
            Assert.False(updater.Shown(Function(f) f.ButtonStart.Enabled))
            Assert.True(updater.Shown(Function(f) f.SerialScanTimer.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub DetectShowsTheBoardsData()
        Dim image As String = IO.Path.GetTempFileName()
        IO.File.Delete(image)
        Using updater As New Updater()
            updater.PlugBoard(4242, 7, image)
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            Assert.Equal("Galretra device found", updater.Shown(Function(f) f.LabelStatus.Text))
            Assert.Equal("4242", updater.Shown(Function(f) f.LabelSerial.Text))
            Assert.Equal("7", updater.Shown(Function(f) f.LabelMAC.Text))
            Assert.Equal("Invalid", updater.Shown(Function(f) f.LabelCurFW.Text))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFlashesTheImages()
        Dim image As String = IO.Path.GetTempFileName()
        IO.File.Delete(image)
        Using updater As New Updater()
            updater.PlugBoard(4243, 7, image)
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            updater.Form.Invoke(New Action(AddressOf updater.Form.ButtonStart.PerformClick))
            Assert.True(updater.WaitFor(Function(f) f.LabelStatus.Text = "Update Finished. Please disconnect Galretra and close this application."))
            Assert.Equal("30", updater.Shown(Function(f) f.LabelCurFW.Text))
            Assert.Equal(100, updater.Shown(Function(f) f.ProgressBar1.Value))
            Assert.False(updater.Shown(Function(f) f.ButtonStart.Enabled))
        End Using
        Dim expected(&H3FFFF) As Byte
        IO.File.ReadAllBytes(image).CopyTo(expected, 0)
        For i As Integer = &H10000 To &H3FFFF
            expected(i) = 255
        Next
        Global.SelviMex.My.Resources.updatebins.application.CopyTo(expected, &H10000)
        Global.SelviMex.My.Resources.updatebins.appd.CopyTo(expected, &H3FFE0)
        Assert.Equal(expected, IO.File.ReadAllBytes(image))
    End Sub
End Class
