Public Class UpdaterTests
    <Fact>
    Public Sub StartShowsTheUpdaterAndKeepsScanning()
        Using updater As New Updater("/dev/ttyS0" & ControlChars.Tab & "ACPI\PNP0501\0")
            Threading.Thread.Sleep(1500)
            Assert.Equal("Updater firmware version: 30", updater.Shown(Function(f) f.LabelFWUpdateVer.Text))
            Assert.Equal("Please connect Galretra", updater.Shown(Function(f) f.LabelStatus.Text))
            Assert.False(updater.Shown(Function(f) f.ButtonStart.Enabled))
            Assert.True(updater.Shown(Function(f) f.Visible And f.SerialScanTimer.Enabled))
        End Using
    End Sub

    <Theory>
    <InlineData(-1, "Invalid")>
    <InlineData(12, "12")>
    Public Sub DetectShowsTheBoardsData(ByVal firmware As Integer, ByVal shown As String)
        Dim image As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        If firmware >= 0 Then
            Dim flash(&H3FFFF) As Byte
            BitConverter.GetBytes(firmware).CopyTo(flash, &H3FFE0)
            IO.File.WriteAllBytes(image, flash)
        End If
        Using updater As New Updater()
            updater.PlugBoard(4242, 7, image)
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            Assert.Equal("Galretra device found", updater.Shown(Function(f) f.LabelStatus.Text))
            Assert.Equal("4242", updater.Shown(Function(f) f.LabelSerial.Text))
            Assert.Equal("7", updater.Shown(Function(f) f.LabelHWVer.Text))
            Assert.Equal(shown, updater.Shown(Function(f) f.LabelCurFW.Text))
        End Using
    End Sub

    <Fact>
    Public Sub DetectReportsAPortThatWontOpen()
        Using updater As New Updater("/nonexistent/galretra" & ControlChars.Tab & "USB\VID_120B&PID_C918\1")
            Assert.True(updater.WaitFor(Function(f) f.LabelStatus.Text = "Can't open communication port. [Error C1_0]"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFlashesTheImages()
        Dim image As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Using updater As New Updater()
            updater.PlugBoard(4243, 7, image)
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            updater.Form.Invoke(New Action(AddressOf updater.Form.ButtonStart.PerformClick))
            Assert.True(updater.WaitFor(Function(f) f.LabelStatus.Text = "Update Finished. Please disconnect Galretra and close this application."))
            Assert.Equal("30", updater.Shown(Function(f) f.LabelCurFW.Text))
            Assert.Equal(100, updater.Shown(Function(f) f.ProgressBar1.Value))
            Assert.False(updater.Shown(Function(f) f.ButtonStart.Enabled))
        End Using
        Dim expected() As Byte = Enumerable.Repeat(CByte(255), &H40000).ToArray()
        Global.SelviMex.My.Resources.updatebins.application.CopyTo(expected, &H10000)
        Global.SelviMex.My.Resources.updatebins.appd.CopyTo(expected, &H3FFE0)
        Assert.Equal(expected, IO.File.ReadAllBytes(image))
    End Sub

    <Fact>
    Public Sub UpdateStopsWhenNoAckComes()
        Using updater As New Updater()
            updater.PlugBoard(4244, 7, IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            updater.Signal("STOP")
            updater.Form.Invoke(New Action(AddressOf updater.Form.ButtonStart.PerformClick))
            Assert.True(updater.WaitFor(Function(f) f.LabelStatus.Text = "Update failed, please disconnect Galretra and restart this application [Error S1_0]"))
            Assert.False(updater.Shown(Function(f) f.ButtonStart.Enabled))
            Dim port As Object = updater.Shown(Function(f) GetType(Form1).GetProperty("serport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
            Assert.False(port.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateReadsNoMoreOnceAFailedStepClosesThePort()
        Dim link As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & link & " pty,raw,echo=0,link=" & link & "-host")
        While Not IO.File.Exists(link & "-host")
            Threading.Thread.Sleep(20)
        End While
        ' Frames as the board sends them: the ack (F0FA), and the device info (F104) of serial 1, HW 7
        ' and firmware 12.
        Dim ack() As Byte = {0, 5, &HFA, &HF0, &H74, &H90, 0}
        Dim devinfo() As Byte = {0, 6, 4, &HF1, &H40, &H46, 1, 1, 1, 2, 7, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 2, 12, 1, 1, 1, 0}
        Using board As New IO.FileStream(link, IO.FileMode.Open, IO.FileAccess.ReadWrite), updater As New Updater(link & "-host" & ControlChars.Tab & "USB\VID_120B&PID_C918\1")
            Assert.True(updater.WaitFor(Function(f) f.LabelStatus.Text = "Galretra device found"))
            board.Write(ack.Concat(devinfo).ToArray(), 0, ack.Length + devinfo.Length)
            board.Flush()
            Assert.True(updater.WaitFor(Function(f) f.ButtonStart.Enabled))
            updater.Form.Invoke(New Action(AddressOf updater.Form.ButtonStart.PerformClick))
            ' While the form is busy, two acks come at once and the board is unplugged: the step that
            ' the first ack starts fails to write and closes the port, so the second stays unread.
            updater.Form.Invoke(New Action(Sub()
                                               Dim port As Object = GetType(Form1).GetProperty("serport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(updater.Form)
                                               board.Write(ack.Concat(ack).ToArray(), 0, 2 * ack.Length)
                                               board.Flush()
                                               While port.BytesToRead <> ack.Length
                                                   Threading.Thread.Sleep(20)
                                               End While
                                               Process.Start("kill", CStr(socat.Id)).WaitForExit()
                                               socat.WaitForExit()
                                           End Sub))
            Threading.Thread.Sleep(1000)
            Assert.Equal("Update failed, please disconnect Galretra and restart this application [Error WR1_1]", updater.Shown(Function(f) f.LabelStatus.Text))
        End Using
    End Sub
End Class
