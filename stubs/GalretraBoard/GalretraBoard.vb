' Stand-in for the Galretra board's bootloader, for running the updater where there is no board.
' Arguments: serial number, HW version, flash image file. It plugs in by starting socat with a raw
' pty pair in the temp folder and adding the host-side link to the WMI stand-in's ports table, then
' answers the updater's packets, writing its flash (0x08000000 to 0x0803FFFF) to the image file.
' Enter or Ctrl+C unplugs it: its line leaves the ports table and socat ends.
Module GalretraBoard
    Private Const flash_base As Integer = &H8000000
    Private ReadOnly sector_start() As Integer = {0, &H4000, &H8000, &HC000, &H10000, &H20000, &H40000}
    Private flash(&H3FFFF) As Byte
    Private image_file As String
    Private port As IO.FileStream
    Private address As Integer
    Private socat As Process
    Private ports_table As String
    Private ports_line As String

    Sub Main(ByVal args() As String)
        Dim serial As UInt32 = UInt32.Parse(args(0))
        Dim hwversion As UInt32 = UInt32.Parse(args(1))
        image_file = args(2)
        If IO.File.Exists(image_file) Then
            flash = IO.File.ReadAllBytes(image_file)
        Else
            erase_range(0, flash.Length)
        End If

        Dim board_link As String = IO.Path.Combine(IO.Path.GetTempPath(), "galretra-" & serial & "-board")
        Dim host_link As String = IO.Path.Combine(IO.Path.GetTempPath(), "galretra-" & serial & "-host")
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & board_link & " pty,raw,echo=0,link=" & host_link)
        While Not (IO.File.Exists(board_link) And IO.File.Exists(host_link))
            Threading.Thread.Sleep(20)
        End While
        port = New IO.FileStream(board_link, IO.FileMode.Open, IO.FileAccess.ReadWrite)

        ports_table = Environment.GetEnvironmentVariable("SELVIMEX_PORTS")
        If ports_table Is Nothing Then ports_table = IO.Path.Combine(IO.Path.GetTempPath(), "selvimex-ports.txt")
        ports_line = host_link & ControlChars.Tab & "USB\VID_120B&PID_C918\" & serial
        IO.File.AppendAllText(ports_table, ports_line & vbLf)

        Dim server As New Threading.Thread(Sub() serve(serial, hwversion))
        server.IsBackground = True
        server.Start()
        AddHandler Console.CancelKeyPress, Sub(sender, e) unplug()
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) unplug()
        Console.WriteLine("Galretra " & serial & " plugged in at " & host_link & ". Press Enter to unplug.")
        Console.ReadLine()
        unplug()
    End Sub

    Private Sub unplug()
        IO.File.WriteAllLines(ports_table, IO.File.ReadAllLines(ports_table).Where(Function(l) l <> ports_line))
        Process.Start("kill", CStr(socat.Id)).WaitForExit()
        socat.WaitForExit()
    End Sub

    ' Reads zero-delimited frames from the port and answers each one that passes the check.
    Private Sub serve(ByVal serial As UInt32, ByVal hwversion As UInt32)
        Dim frame As New List(Of Byte)
        Dim input As New IO.FileStream(port.SafeFileHandle, IO.FileAccess.Read)    'a write would drop what its buffer holds
        Try
            Dim b As Integer = input.ReadByte()
            While b >= 0
                If b <> 0 Then
                    frame.Add(b)
                ElseIf frame.Count > 0 Then
                    handle(cobs_decode(frame.ToArray()), serial, hwversion)
                    frame.Clear()
                End If
                b = input.ReadByte()
            End While
        Catch ex As IO.IOException
            ' unplugged: socat has ended
        End Try
    End Sub

    Private Sub handle(ByVal packet() As Byte, ByVal serial As UInt32, ByVal hwversion As UInt32)
        If packet Is Nothing OrElse packet.Length < 4 Then Return
        Dim crc As Integer = packet(2) + packet(3) * 256
        packet(2) = 0
        packet(3) = 0
        If crc16(packet) <> crc Then Return

        Dim cmdid As Integer = packet(0) + packet(1) * 256
        Select Case cmdid
            Case &HF001    'erase_sector
                erase_range(sector_start(packet(4)), sector_start(packet(4) + 1))
            Case &HF002    'dnload: length, then the bytes to write
                Dim len As Integer = packet(4) + packet(5) * 256
                Array.Copy(packet, 6, flash, address, len)
                address += len
                IO.File.WriteAllBytes(image_file, flash)
            Case &HF003    'setaddress
                address = BitConverter.ToInt32(packet, 4) - flash_base
            Case &HF006    'set_led
                Console.WriteLine("LED " & packet(4) & " colour " & packet(5))
        End Select
        send(&HF0FA, New Byte() {})

        If cmdid = &HF004 Then    'getdevinfo
            Dim info(19) As Byte
            BitConverter.GetBytes(serial).CopyTo(info, 0)
            BitConverter.GetBytes(hwversion).CopyTo(info, 4)
            Array.Copy(flash, &H3FFE0, info, 16, 4)    'firmware version, from the descriptor
            send(&HF104, info)
        End If
    End Sub

    Private Sub erase_range(ByVal first As Integer, ByVal last As Integer)
        For i As Integer = first To last - 1
            flash(i) = 255
        Next
        IO.File.WriteAllBytes(image_file, flash)
    End Sub

    Private Sub send(ByVal cmdid As Integer, ByVal payload() As Byte)
        Dim packet(payload.Length + 3) As Byte
        packet(0) = cmdid And 255
        packet(1) = cmdid >> 8
        payload.CopyTo(packet, 4)
        Dim crc As Integer = crc16(packet)
        packet(2) = crc And 255
        packet(3) = crc >> 8
        Dim frame() As Byte = cobs_encode(packet)
        port.Write(frame, 0, frame.Length)
        port.Flush()
    End Sub

    ' The CCITT CRC (0x1021, start 0xFFFF) over the packet with its CRC field zero; like the
    ' updater, it covers only the length's low byte in bytes.
    Private Function crc16(ByVal packet() As Byte) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To (packet.Length And 255) - 1
            Dim x As Integer = ((crc >> 8) Xor packet(i)) And 255
            x = x Xor (x >> 4)
            crc = ((crc << 8) Xor (x << 12) Xor (x << 5) Xor x) And &HFFFF
        Next
        Return crc
    End Function

    ' A whole frame: zero, the COBS blocks, zero.
    Private Function cobs_encode(ByVal packet() As Byte) As Byte()
        Dim frame As New List(Of Byte) From {0, 0}
        Dim code_at As Integer = 1
        For Each b As Byte In packet
            If b <> 0 Then frame.Add(b)
            If b = 0 Or frame.Count - code_at = 255 Then
                frame(code_at) = frame.Count - code_at
                code_at = frame.Count
                frame.Add(0)
            End If
        Next
        frame(code_at) = frame.Count - code_at
        frame.Add(0)
        Return frame.ToArray()
    End Function

    ' Nothing when a block runs past the frame's end.
    Private Function cobs_decode(ByVal frame() As Byte) As Byte()
        Dim packet As New List(Of Byte)
        Dim i As Integer = 0
        While i < frame.Length
            Dim code As Integer = frame(i)
            If i + code > frame.Length And code <> 1 Then Return Nothing
            For j As Integer = i + 1 To i + code - 1
                packet.Add(frame(j))
            Next
            i += code
            If code <> 255 And i < frame.Length Then packet.Add(0)
        End While
        Return packet.ToArray()
    End Function
End Module
