''' <summary>
''' Builds command packets for a serial-connected device and checks incoming ones. Each packet holds
''' a little-endian 16-bit type, a two-byte CRC slot and a payload. To send, the CRC is computed
''' with its slot zeroed and then written in; the packet is COBS-encoded and written between zero
''' bytes. Received bytes go to recv_indata one at a time until a zero arrives, and that frame is
''' then decoded into cobs_decoded and its CRC checked the same way. setport must be called before
''' sending, and every call shares the module-level buffers, so overlapping calls would overwrite
''' each other's data.
''' </summary>
Module protocol


    Private port As IO.Ports.SerialPort

    Private cobs_coded(4096) As Byte
    ''' <summary>
    ''' Holds the last decoded received packet, which callers read after recv_indata returns a
    ''' positive length.
    ''' </summary>
    Public cobs_decoded(4096) As Byte
    Private packetout_buf(4100) As Byte
    ''' <summary>
    ''' Counts the bytes collected in inbuf since the last zero delimiter.
    ''' </summary>
    Private inptr As Integer = 0
    Private inbuf(4096) As Byte

    Public Sub setport(ByVal p As IO.Ports.SerialPort)
        port = p
        ' Drops any partial frame gathered from a previous port.
        inptr = 0
    End Sub

    Private Function send_packet(ByVal type As UInt16, ByVal payload() As Byte) As Integer
        Dim mycrc As UInt16
        Dim outlen As Integer
        Dim ret As Integer
        Dim dummypayload(1) As Byte
        Dim paylen As Integer

        ' A missing payload sends a header-only packet of four bytes.
        If payload Is Nothing Then
            payload = dummypayload
            paylen = 0
        Else
            paylen = payload.Length
        End If

        'setup packet
        packetout_buf(0) = type And 255
        packetout_buf(1) = (type >> 8) And 255
        ' The CRC slot is zeroed before the CRC is computed, and check_recv_packet zeroes the same
        ' bytes before checking.
        packetout_buf(2) = 0
        packetout_buf(3) = 0
        If paylen > 0 Then
            Array.Copy(payload, 0, packetout_buf, 4, paylen)
        End If

        'calculate crc
        mycrc = crc16(packetout_buf, paylen + 4, 0)

        'stuff it back in
        packetout_buf(2) = mycrc And 255
        packetout_buf(3) = (mycrc >> 8) And 255

        logbin(packetout_buf, paylen + 4)

        'cobs encode it
        outlen = cobs_encode(packetout_buf, paylen + 4)

        'log the encoded packet
        logbin(cobs_coded, outlen)

        'prepend and append 0
        packetout_buf(0) = 0
        ' packetout_buf is reused for the framed output, since its contents are already encoded in
        ' cobs_coded.
        Array.Copy(cobs_coded, 0, packetout_buf, 1, outlen)
        packetout_buf(outlen + 1) = 0

        logbin(packetout_buf, outlen + 2)

        If port.IsOpen = True Then
            Try
                port.Write(packetout_buf, 0, outlen + 2)
            Catch ex As Exception
                Form1.AppError("Update failed, please disconnect Galretra and restart this application", "WR1")
            End Try
            ' A write exception is reported through Form1.AppError but still returns 0; only a
            ' closed port returns 1.
            ret = 0
        Else
            Form1.AppError("Update failed, please disconnect Galretra and restart this application", "SW1")
            ret = 1
        End If

        Return ret
    End Function

    Private Function cobs_decode(ByVal indata() As Byte, ByVal inlen As Integer) As Integer
        Dim ptr As Integer
        Dim ptr_out As Integer
        Dim i As Integer
        Dim numtocopy As Integer

        ptr = 0
        ptr_out = 0
        While ptr < inlen
            ' Each code byte gives one more than the count of data bytes before the next zero, so
            ' 03 11 22 02 33 decodes to 11 22 00 33, length 4.
            numtocopy = indata(ptr)
            'a byte with a value of 1 is actually 0
            'if the numtocopy value is too big, the last byte is stripped
            If (ptr + numtocopy > inlen) And Not (numtocopy = 1) Then
                Return 0
            End If

            'copy the next numtocopy - 1 bytes
            ptr = ptr + 1
            For i = 1 To numtocopy - 1
                cobs_decoded(ptr_out) = indata(ptr)
                ptr_out = ptr_out + 1
                ptr = ptr + 1
            Next
            'if this is not the end of the buffer or a 255 then write a NUL
            If ((numtocopy <> 255) And (ptr <> inlen)) Then
                'next byte is stripped NUL
                cobs_decoded(ptr_out) = 0
                ptr_out = ptr_out + 1
            End If
        End While

        Return ptr_out
    End Function

    Private Function cobs_encode(ByVal indata() As Byte, ByVal inlen As Integer) As Integer
        Dim ptr_out As Integer
        Dim ptr_in As Integer
        Dim last_write_ptr As Integer
        Dim last_write_val As Integer

        ' Slot 0 is reserved for the first code byte; last_write_ptr is the open code slot and
        ' last_write_val counts its bytes plus one. For example, 11 00 22 encodes to 02 11 02 22,
        ' length 4.
        ptr_out = 1
        ptr_in = 0
        last_write_ptr = 0
        last_write_val = 1
        While ptr_in < inlen
            If indata(ptr_in) = 0 Then
                ' this is a nul,store it in parameter 2
                cobs_coded(last_write_ptr) = last_write_val
                last_write_val = 1
                last_write_ptr = ptr_out
                ptr_out = ptr_out + 1
                ptr_in = ptr_in + 1
            Else
                ' this is not a nul,copy it
                cobs_coded(ptr_out) = indata(ptr_in)
                ptr_out = ptr_out + 1
                ptr_in = ptr_in + 1
                last_write_val = last_write_val + 1
                ' After 254 non-zero bytes the block is closed with code 255 and a new slot is
                ' opened without consuming a zero.
                If last_write_val = 255 Then
                    'if too large then need to write skipping the nul if it is within the last byte
                    cobs_coded(last_write_ptr) = last_write_val
                    last_write_val = 1
                    last_write_ptr = ptr_out
                    ptr_out = ptr_out + 1
                End If
            End If
        End While
        ' Filling the last open slot leaves the output free of zero bytes.
        cobs_coded(last_write_ptr) = last_write_val
        Return ptr_out
    End Function

    Private Function crc16(ByVal indata() As Byte, ByVal inlen As Integer, ByVal startoffset As Integer) As UInt16
        Dim bytes_left As Byte
        Dim crc_term As UInt16
        Dim crc_byte As Integer
        Dim my_ptr As Integer
        Dim my_crc As UInt16

        my_ptr = startoffset
        ' Uses the table-free CRC-16-CCITT update (polynomial 0x1021) starting from 0xFFFF; shifts
        ' on UInt16 drop the bits above 16.
        my_crc = 65535
        bytes_left = (inlen And 255)

        While (bytes_left > 0)
            bytes_left = bytes_left - 1

            crc_byte = (my_crc >> 8) Xor indata(my_ptr)
            my_ptr = my_ptr + 1
            crc_byte = crc_byte Xor (crc_byte >> 4)
            crc_term = (Convert.ToUInt16(crc_byte) << 5) Xor crc_byte
            crc_term = crc_term Xor (Convert.ToUInt16(crc_byte) << 12)

            my_crc = (my_crc << 8) Xor crc_term

        End While
        Return my_crc
    End Function

    Private Function check_recv_packet(ByVal indata() As Byte, ByVal inlen As Integer) As Integer
        Dim actcrc As UInt16
        Dim declen As Integer
        Dim neededcrc As UInt16

        declen = cobs_decode(indata, inlen)

        If (declen = 0) Then Return -1
        If (declen > inlen) Then Return -2

        ' The CRC is read little-endian from bytes 2 and 3. The result is the decoded length on a
        ' match and -3 on a mismatch.
        neededcrc = cobs_decoded(2) + cobs_decoded(3) * 256
        cobs_decoded(2) = 0
        cobs_decoded(3) = 0

        actcrc = crc16(cobs_decoded, declen, 0)
        If (actcrc = neededcrc) Then
            Return declen
        End If

        Return -3
    End Function

    Public Function recv_indata(ByVal b As Byte) As Integer
        Dim r As Integer

        If (b = 0) Then
            'very special case to ignore receive idle
            If (inptr = 0) Then Return 0

            ' Frames shorter than four encoded bytes are dropped and give -1.
            If (inptr < 4) Then
                inptr = 0
                Return -1
            End If
            r = check_recv_packet(inbuf, inptr)
            inptr = 0
            Return r
        End If

        ' On overflow the frame is discarded and the function returns -2.
        If (inptr < inbuf.Length - 1) Then
            inbuf(inptr) = b
            inptr = inptr + 1
        Else
            inptr = 0
            Return -2
        End If
        Return 0
    End Function


    Public Function dnload(ByVal data() As Byte, ByVal len As Integer) As Integer

        ' The full 2051-byte temp is always sent, so the first two bytes carry the real length;
        ' len can be at most 2049.
        Dim temp(2050) As Byte

        temp(0) = len And 255
        temp(1) = (len >> 8) And 255

        Array.Copy(data, 0, temp, 2, len)

        Return send_packet(&HF002, temp)
    End Function

    Public Function erase_sector(ByVal sector As Integer) As Integer
        ' x has two elements, so the payload is the sector byte followed by a zero, and sector
        ' must fit in a byte.
        Dim x(1) As Byte
        x(0) = sector
        Return send_packet(&HF001, x)
    End Function

    Public Function getdevinfo() As Integer
        Return send_packet(&HF004, Nothing)
    End Function

    Public Function setaddress(ByVal address As UInt32) As Integer
        ' Five bytes: the address little-endian, then a zero.
        Dim temp(4) As Byte
        temp(0) = address And &HFF
        temp(1) = (address >> 8) And &HFF
        temp(2) = (address >> 16) And &HFF
        temp(3) = (address >> 24) And &HFF
        Return send_packet(&HF003, temp)
    End Function

    Public Function set_led(ByVal led As Integer, ByVal color As Integer) As Integer
        ' Three bytes: led, color, then a zero.
        Dim temp(2) As Byte

        temp(0) = led
        temp(1) = color
        Return send_packet(&HF006, temp)

    End Function

    Public Function validate() As Integer
        Return send_packet(&HF005, Nothing)
    End Function

    Public Sub logbin(ByVal data() As Byte, ByVal len As Integer)
        ' Writes the bytes as dash-separated hex to the debug output.
        Debug.WriteLine(BitConverter.ToString(data, 0, len))
    End Sub
End Module
