Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Management
Imports System.Media
Imports System.Runtime.InteropServices
Public Class Form1
    Private Const updater_fw_version As Integer = 30
    Public Delegate Sub intdelegate(ByVal indata() As Byte, ByVal len As Integer)
    Private portname As String = ""
    Private WithEvents serport As SerialPort 'the serial port used for communication
    Private update_statecnt As Integer = 0
    Private devinfoack_expected As Boolean = False

    Private Sub SerialScanTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SerialScanTimer.Tick
        Try
            Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SerialPort")
            Dim found As ManagementObjectCollection = searcher.Get()
            For Each Port As ManagementObject In found
                ' The device is recognised by its USB vendor and product id; ToUpper makes the
                ' match case-insensitive.
                If (Port("PNPDeviceID").ToString().ToUpper().Contains("VID_120B&PID_C918")) Then
                    portname = Port("DeviceID")
                    LabelStatus.Text = "Galretra device found"
                    ' Scanning stops once the device is found, so later ticks do not open the port
                    ' again.
                    SerialScanTimer.Enabled = False
                    serport = New SerialPort(portname)
                    serport.DataBits = 8
                    serport.DiscardNull = False
                    serport.DtrEnable = False
                    Try
                        serport.Open()
                    Catch ex As Exception
                        AppError("Can't open communication port.", "C1")
                        Exit Sub
                    End Try
                    Call setport(serport) 'pass the port to the communication library

                    'obtain the device info from galretra
                    devinfoack_expected = True
                    getdevinfo()
                End If
            Next
            found.Dispose()
            searcher.Dispose()
        Catch err As ManagementException
            SerialScanTimer.Enabled = False
            AppError("An error occurred while querying for WMI data: " + err.Message, "W1")
            Exit Sub
        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LabelFWUpdateVer.Text += " " + CStr(updater_fw_version)

        'start serial detection timer
        SerialScanTimer.Enabled = True
    End Sub

    Private Sub ButtonStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStart.Click
        ButtonStart.Enabled = False
        LabelStatus.Text = "Update in progess"
        ProgressBar1.Style = ProgressBarStyle.Marquee
        doupdate(False, False)
    End Sub

    Private Sub Receiver(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles serport.DataReceived
        Dim curbyte As Byte
        Dim i As Integer = serport.BytesToRead
        Dim recvlen As Integer
        Dim recvpacket(0) As Byte

        ' Only the bytes present when the event fired are read, and none once a failed step has
        ' closed the port. Bytes arriving later raise another DataReceived event.
        While (i > 0 AndAlso serport.IsOpen)
            curbyte = serport.ReadByte()
            recvlen = recv_indata(curbyte)
            If (recvlen > 0) Then    'a whole packet has been received
                'handle the packet in the main thread
                ReDim recvpacket(recvlen)
                Array.Copy(cobs_decoded, recvpacket, recvlen)
                ' DataReceived runs off the UI thread, so the packet is marshalled to the form.
                ' Invoke blocks until handlepacket returns before the next byte is read.
                Me.Invoke(New intdelegate(AddressOf handlepacket), recvpacket, recvlen)
            End If
            i -= 1
        End While
    End Sub

    Private Sub handlepacket(ByVal indata() As Byte, ByVal len As Integer)
        ' The command id is little-endian in the first two decoded bytes; for example, bytes FA F0
        ' give &HF0FA.
        Dim cmdid As UInt16 = CUShort(cobs_decoded(0) + (cobs_decoded(1) * 256))

        Select Case (cmdid)
            Case &HF0FA    'a simple command ack
                ' The timer is stopped before doupdate may restart it for the next step.
                SerialAckTimer.Stop()
                ' The ack to getdevinfo is swallowed here so it does not advance the update state
                ' machine. Every other ack drives the next update step.
                If devinfoack_expected Then
                    devinfoack_expected = False
                Else
                    doupdate(True, False)
                End If

            Case &HF104    'device info response
                Call logbin(cobs_decoded, len)
                LabelSerial.Text = CStr(BitConverter.ToUInt32(cobs_decoded, 4))
                LabelHWVer.Text = CStr(BitConverter.ToUInt32(cobs_decoded, 8))
                Dim version As UInt32 = BitConverter.ToUInt32(cobs_decoded, 20)
                If (version = UInt32.MaxValue) Then    'bootloader erases the whole Flash at the beginning of firmware update
                    LabelCurFW.Text = "Invalid"
                Else
                    LabelCurFW.Text = CStr(version)
                End If

                ButtonStart.Enabled = True
            Case &HF0F0    'flash erase response
        End Select
    End Sub

    Private Sub SerialAckTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SerialAckTimer.Tick
        AppError("Update failed, please disconnect Galretra and restart this application", "S1")
    End Sub

    ''' <summary>
    ''' Each call sends one step's command and arms the ack timer. The first call from the button
    ''' starts at state 0 without advancing. After that, ack=True moves on and ack=False reports
    ''' error 2.
    ''' </summary>
    Private Function doupdate(ByVal ack As Boolean, ByVal reset As Boolean) As Integer
        Static update_started As Boolean = False
        Static download_finished As Boolean = False
        Dim ret As Integer
        If (reset) Then
            update_statecnt = 0
            download_finished = dodownload(Nothing, True)
            Return update_statecnt
        End If

        If (update_started) Then
            If (ack) Then
                ' States 7 and 9 each send their file in 2048-byte chunks, one chunk per ack. The
                ' state advances only once dodownload has reported the last chunk sent, so earlier
                ' acks re-enter the same state and send the next chunk.
                If (update_statecnt = 7 Or update_statecnt = 9) Then    'the file download operation needs multiple steps
                    If (download_finished) Then
                        update_statecnt += 1
                    End If
                Else
                    update_statecnt += 1
                End If
            Else
                AppError("Update failed, please disconnect Galretra and restart this application", "2")
                update_statecnt = 0
                Return update_statecnt
            End If
        End If

        Select Case (update_statecnt)
            Case 0
                ret = set_led(1, 2)
            Case 1
                ret = set_led(2, 2)
            Case 2
                ret = set_led(3, 2)
            Case 3
                ret = set_led(4, 2)
            Case 4
                ret = erase_sector(4) 'flash sector 4
            Case 5
                ret = erase_sector(5) 'flash sector 5
            Case 6
                ret = setaddress(&H8010000) 'set address pointer to 0x08010000
            Case 7
                download_finished = dodownload(My.Resources.updatebins.application, False)
            Case 8
                ret = setaddress(&H803FFE0) 'set address pointer to 0x0803FFE0 because the app descriptor starts there
            Case 9
                download_finished = dodownload(My.Resources.updatebins.appd, False)
            Case 10
                ret = protocol.validate() 'check the crc
            Case 11
                ret = set_led(1, 1)
            Case 12
                ret = set_led(2, 1)
            Case 13
                ret = set_led(3, 1)
            Case 14
                ret = set_led(4, 1)
            Case 15
                LabelStatus.Text = "Update Finished. Please disconnect Galretra and close this application."
                LabelCurFW.Text = updater_fw_version
                ButtonStart.Enabled = False

                SerialAckTimer.Stop()

                ProgressBar1.Style = ProgressBarStyle.Continuous
                ProgressBar1.Value = 100

                update_statecnt = 0
                Return update_statecnt
        End Select

        ' ret stays 0 in states 7 and 9, so a download step always waits for an ack.
        If (ret = 1) Then  'error
            AppError("Update failed, please disconnect Galretra and restart this application", "3")
        Else    'communication ok, wait for a response
            update_started = True
            ' The 5-second limit applies per step, since the timer is restarted for every command.
            ' If it expires, error S1 is reported.
            SerialAckTimer.Interval = 5000
            SerialAckTimer.Start()
        End If

        Return update_statecnt
    End Function

    'does one 2K file download step from the data array
    Private Function dodownload(ByVal data() As Byte, ByVal reset As Boolean)
        ' Static, so the read position persists across acks. It returns to 0 when a file completes
        ' or when a reset is requested.
        Static Index As Integer = 0     'next byte to read from the data array
        Dim len As Integer              'len of data array
        Dim toread As Integer           'next packet len
        Dim curdata() As Byte           'next packet

        If (reset) Then
            Index = 0
            Return False
        End If

        len = data.Length

        ' Example: a 5000-byte file goes out as 2048, 2048 and 904 bytes, and only the third call
        ' returns True.
        toread = 2048    'read a max of 2048 bytes
        If (len - Index) < 2048 Then toread = len - Index    'if there are less bytes to read, adjust length

        ReDim curdata(toread)

        Array.Copy(data, Index, curdata, 0, toread)
        dnload(curdata, toread)

        Index += toread

        If (Index = len) Then   'have we finished the download step?
            Index = 0
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub AppError(ByVal Text As String, ByVal ErrorCode As String)
        ' The state count is read before the reset below, so for example "Error 3_5" means the
        ' sector 5 erase failed.
        LabelStatus.Text = Text + " [Error " & ErrorCode & "_" & CStr(update_statecnt) & "]"
        SerialAckTimer.Stop()
        ' The reset also rewinds the download position, so a new attempt starts the file from byte
        ' 0.
        doupdate(False, True)	'reset the upgrade state counter
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ButtonStart.Enabled = False
        If ((serport IsNot Nothing) AndAlso (serport.IsOpen)) Then
            serport.Close()
        End If
    End Sub
End Class
