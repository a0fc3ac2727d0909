''' <summary>
''' Reads an Intel HEX firmware file into a 128 KiB image, checks every record's checksum, and
''' streams the image to a device over the serial port if a fixed signature is found in it. The
''' image is a Short array in which -1 marks bytes the file never set, so 256-byte pages with no
''' data are skipped, and unset bytes inside a sent page go out as 255. FirmwareUpload runs the
''' whole sequence: a raw start sequence, the firmware-type command, ZAP, one flash frame per
''' non-empty page, then SET and GO. Each frame is a command code, a transaction byte that grows by
''' one per frame, an optional payload, and a one-byte sum of all earlier frame bytes.
''' </summary>
Module FirmwareUploader
    ''' <summary>
    ''' Milliseconds Send256Bytes sleeps after each page frame; no reply is read, so this sleep is
    ''' the only pacing between pages.
    ''' </summary>
    Friend PageWritingTimeMS As Integer = 16
    Friend PageWritingTimeMS_Default As Integer = 16

    ' hex string to byte
    Private Function HexToByte(ByVal s As String) As Byte
        ' Converts the first two characters of s, high nibble first; a character outside 0-9, A-F
        ' and a-f counts as 0 instead of failing, so "B7" gives 11*16+7 = 183 and "3G" gives 48.
        Dim Number As Byte
        Dim Digit1 As Byte
        Dim Digit2 As Byte

        Dim S1 As String = s.Substring(0, 1)
        Dim S2 As String = s.Substring(1, 1)

        If S2 >= "0" And S2 <= "9" Then
            Digit2 = CByte(Val(S2))
        ElseIf S2 >= "A" And S2 <= "F" Then
            ' A letter's distance from "A" plus 10 gives its nibble, e.g. "C" is 2 + 10 = 12.
            Digit2 = CByte(Asc(S2)) - CByte(Asc("A")) + 10
        ElseIf S2 >= "a" And S2 <= "f" Then
            Digit2 = CByte(Asc(S2)) - CByte(Asc("a")) + 10
        Else
            Digit2 = 0
        End If

        If S1 >= "0" And S1 <= "9" Then
            Digit1 = CByte(Val(S1))
        ElseIf S1 >= "A" And S1 <= "F" Then
            Digit1 = CByte(Asc(S1)) - CByte(Asc("A")) + 10
        ElseIf S1 >= "a" And S1 <= "f" Then
            Digit1 = CByte(Asc(S1)) - CByte(Asc("a")) + 10
        Else
            Digit1 = 0
        End If

        Number = Digit1 * 16 + Digit2
        Return Number
    End Function

    ' -----------------------------------------------------------------------------
    ' -----------------------------------------------------------------------------


    ' -----------------------------------------------------------------------------
    ' Send ZAP
    ' -----------------------------------------------------------------------------
    Private Sub SendZapCks(ByVal Transact As Byte)
        ' Sends the frame 0x01, Transact, checksum, where the checksum is 1 plus Transact.
        Dim CKS_byte(0) As Byte
        Dim one_byte(0) As Byte
        If COM_IsOpened() = False Then Exit Sub

        one_byte(0) = &H1 'ZAP code
        CKS_byte(0) = one_byte(0)
        COM_Write(one_byte, 0, 1)

        one_byte(0) = Transact
        CKS_byte(0) += one_byte(0)
        COM_Write(one_byte, 0, 1)

        COM_Write(CKS_byte, 0, 1)
        Form_Options.WriteLineToTextBox("ZAP --------------------- " & Transact.ToString)
        Threading.Thread.Sleep(10)
    End Sub


    ' -----------------------------------------------------------------------------
    ' Send 256 flash data bytes
    ' -----------------------------------------------------------------------------
    Private Sub Send256Bytes(ByVal Transact As Byte, ByVal Row() As Short, ByVal RowAddress As Integer)
        Dim one_byte(0) As Byte
        Dim CKS_byte(0) As Byte
        Dim address(3) As Byte
        If COM_IsOpened() = False Then Exit Sub

        one_byte(0) = &H2 'flash code
        CKS_byte(0) = one_byte(0)
        COM_Write(one_byte, 0, 1)

        one_byte(0) = Transact
        CKS_byte(0) += one_byte(0)
        COM_Write(one_byte, 0, 1)

        ' The four bytes of RowAddress go out in BitConverter order, which is low byte first on a
        ' little-endian machine, e.g. 0x12300 is sent as 00 23 01 00.
        address = BitConverter.GetBytes(RowAddress)
        CKS_byte(0) += address(0)
        CKS_byte(0) += address(1)
        CKS_byte(0) += address(2)
        CKS_byte(0) += address(3)
        COM_Write(address, 0, 4)

        ' Row comes from the Short image, so -1 (never set by the file) is sent as 255; every
        ' other entry is already 0 to 255.
        For Each F_byte As Short In Row
            If F_byte = -1 Then
                one_byte(0) = 255
            Else
                one_byte(0) = F_byte
            End If
            CKS_byte(0) += one_byte(0)
            COM_Write(one_byte, 0, 1)
        Next

        COM_Write(CKS_byte, 0, 1)
        Form_Options.WriteLineToTextBox("Writing row at: " & RowAddress.ToString.PadLeft(6) & "    " & Transact.ToString)
        Threading.Thread.Sleep(PageWritingTimeMS)
    End Sub


    ' -----------------------------------------------------------------------------
    ' Send SET and GO
    ' -----------------------------------------------------------------------------
    Private Sub SendSetCksAndGo(ByVal Transact As Byte)
        Dim CKS_byte(0) As Byte
        Dim one_byte(0) As Byte
        If COM_IsOpened() = False Then Exit Sub

        one_byte(0) = &H3
        CKS_byte(0) = one_byte(0)
        COM_Write(one_byte, 0, 1)

        one_byte(0) = Transact
        CKS_byte(0) += one_byte(0)
        COM_Write(one_byte, 0, 1)

        COM_Write(CKS_byte, 0, 1)
        Form_Options.WriteLineToTextBox("SET and GO -------------- " & Transact.ToString)
        Threading.Thread.Sleep(10)
    End Sub

    ' -----------------------------------------------------------------------------
    ' flash upload
    ' -----------------------------------------------------------------------------
    Friend Sub FirmwareUpload()
        ' With a closed port the upload returns at once, without reading the file.
        If COM_IsOpened() = False Then Exit Sub
        Form_Options.TextBox1.Text = ""

        Dim F_content() As Short
        Dim F_segment As Integer
        Dim CheckSumERROR As Boolean = False
        Dim resetCheck As Short
        Dim deviceaddress As Short
        Dim devicetype As Short

        'save the firmware in a large array
        Dim reader As IO.StreamReader
        Dim RecordAddress As Integer = 0
        Dim ProgressMax As Integer = 0
        F_segment = 0
        ' 131072 entries cover two 64 KiB segments; a record that lands past this throws and is
        ' handled by the Catch below.
        ReDim F_content(128 * 1024 - 1)
        Dim Transact As Byte = 0

        ' -1 marks bytes the file never set, which later decides which pages are sent.
        For i = 0 To F_content.Length - 1
            F_content(i) = -1
        Next


        reader = IO.File.OpenText(FirmwareFilePathAndName)
        Try
        Do While Not reader.EndOfStream And Not CheckSumERROR
            Dim the_line As String = reader.ReadLine()

            ' The shortest record, ":LLAAAATTCC", has 11 characters, so any shorter line, an empty
            ' one included, stops the load as an error.
            If the_line.Length >= 11 Then 'check colon of hex format 
                If the_line.Substring(0, 1) = ":" Then
                    Dim the_record As String = the_line.Substring(1)
                    Dim bytes_to_read As Byte = HexToByte(the_record.Substring(0, 2))
                    Dim address_byte_1 As Byte = HexToByte(the_record.Substring(2, 2))
                    Dim address_byte_2 As Byte = HexToByte(the_record.Substring(4, 2))
                    ' The record address is big-endian, e.g. "1234" gives 0x12*256 + 0x34 = 4660.
                    RecordAddress = address_byte_1 * 256 + address_byte_2
                    ' The progress maximum follows the highest record address read, so the EOF
                    ' record at address 0 does not lower it.
                    ProgressMax = Math.Max(ProgressMax, RecordAddress + (F_segment * 65536))
                    Dim type As Byte = HexToByte(the_record.Substring(6, 2))
                    ' The record checksum covers the count, both address bytes, the type and the
                    ' data; a record is valid when adding its stored checksum leaves a low byte of
                    ' 0, e.g. ":00000001FF" gives 1 + 0xFF = 256.
                    Dim ckSumNum As Byte = bytes_to_read + address_byte_1 + address_byte_2 + type

                    Select Case type
                        ' An extended linear address record sets F_segment, so later data goes to
                        ' F_segment*65536 + address, e.g. segment 1 and address 0x0010 give index
                        ' 65552.
                        Case 4
                            Dim address_highB1 As Byte = HexToByte(the_record.Substring(8, 2))
                            Dim address_highB2 As Byte = HexToByte(the_record.Substring(10, 2))
                            Dim address_high As UInt16 = address_highB1 * 256 + address_highB2
                            Dim ck As Byte = HexToByte(the_record.Substring(12, 2))
                            ckSumNum = ckSumNum + address_highB1 + address_highB2
                            If ((ckSumNum + ck) And &HFF) = 0 Then
                                F_segment = address_high
                            Else
                                CheckSumERROR = True
                            End If

                        Case 0
                            Dim i As Byte
                            ' After the loop i equals bytes_to_read, so the checksum is read right
                            ' after the data; with a count of 0 the loop does not run and the
                            ' checksum is read at offset 8.
                            For i = 0 To bytes_to_read - 1        ' reading cycle
                                Dim byteI As Byte = HexToByte(the_record.Substring(8 + (i * 2), 2))
                                F_content(F_segment * 65536 + RecordAddress + i) = byteI
                                ckSumNum = ckSumNum + byteI
                            Next
                            Dim ck As Byte = HexToByte(the_record.Substring(8 + (i * 2), 2))       ' load cksum used from cksum string
                            If ((ckSumNum + ck) And &HFF) = 0 Then
                                ' CheckSUM ok
                            Else                                                                                        ' if no == boom
                                CheckSumERROR = True
                            End If

                        ' The end-of-file record is only checked; reading goes on to any later
                        ' lines, and record types other than 0, 1 and 4 are passed over without a
                        ' checksum test.
                        Case 1
                            Dim ck As Byte = HexToByte(the_record.Substring(8, 2))
                            If ((ckSumNum + ck) And &HFF) = 0 Then
                                ' CheckSUM ok
                            Else
                                CheckSumERROR = True
                            End If

                    End Select
                Else
                    CheckSumERROR = True
                End If
            Else
                CheckSumERROR = True
            End If
        Loop
        Catch
            ' A line shorter than its byte count says, or an address past the image, is bad too.
            CheckSumERROR = True
        Finally
            reader.Close()
        End Try
        ' The progress range is set even when the file failed.
        Form_Options.SetProgressBarMinMax(ProgressMax)   'for progress report

        If CheckSumERROR = False Then
            ' The signature as Short, so it can be matched against the Short image.
            Dim Signature() As Short = {90, 227, 134, 180, 223, 158, 252, 221, 187, 126, 61, 18, 199, 37, 222, 154}
            Dim StartSequence() As Byte = {40, 211, 77, 142, 17, 192, 229, 115, 16, 10, 198, 118, 172, 78, 159, 132}

            ' The search starts at 0x2000, so aRange holds 131072 - 8192 = 122880 entries and idx
            ' counts from 0x2000.
            Dim aRange(F_content.Length - &H2000 - 1) As Short
            Array.Copy(F_content, &H2000, aRange, 0, aRange.Length)
            Dim idx As Integer
            idx = FindSubArray(aRange, Signature)

            ' Without the signature nothing is sent to the device.
            If idx <> -1 Then
                ' The three image bytes right after the first signature match are read; devicetype
                ' is the one passed to SendFirmType.
                devicetype = aRange(idx + Signature.Length)
                deviceaddress = aRange(idx + Signature.Length + 1)
                resetCheck = aRange(idx + Signature.Length + 2)

                ' search address of first data and start with the search of last writing
                Dim PageData(255) As Short
                Dim DataWrote As Integer = 0
                Dim byteI As Integer = 0

                ' The start sequence is written raw, with no command code, transaction byte or
                ' checksum.
                COM_Write(StartSequence, 0, StartSequence.Length)


                ' Frames go out in a fixed order: firmware type, ZAP, pages, SET and GO, with
                ' Transact one higher for each frame.
                SendFirmType(Transact, devicetype)           ' firm type in the second byte of the command
                Transact += 1
                SendZapCks(Transact)                        ' send zap to erase flash 
                Transact += 1                               ' increment transaction byte


                ' Each set byte found is rounded down to its 256-byte page, the whole page is
                ' sent, and the search resumes at the next page, e.g. byteI 4660 gives 4660 - 52 =
                ' 4608 and the search resumes at 4864; the image length is a multiple of 256, so
                ' the copy never runs past it.
                Do Until byteI = F_content.Length                 ' begin the writing while
                    If F_content(byteI) <> -1 Then
                        Dim starting_address As Integer = byteI - byteI Mod 256 ' calculate the right address of the first data
                        Array.Copy(F_content, starting_address, PageData, 0, 256)              ' copy 256 bytes to write
                        Send256Bytes(Transact, PageData, starting_address)  ' send first 256 bytes of data , transact is followed by 256 bytes of data
                        Transact += 1
                        byteI = starting_address + 256                  ' start looking for first data at next block address
                        ' Progress advances 256 per page sent, however many bytes of that page the
                        ' file set.
                        DataWrote += 256
                    Else
                        byteI += 1                                      ' increment the data consumed                           
                    End If

                    ' progress report
                    Form_Options.SetProgressBar(DataWrote)

                Loop

                ' SET and GO is the last frame, sent after every page.
                SendSetCksAndGo(Transact)
                Transact += 1

            End If
        End If

    End Sub

    ' -----------------------------------------------------------------------------

    Private Function FindSubArray(ByVal ar() As Short, ByVal key() As Short) As Integer

        If ar Is Nothing Then Return -1
        If key Is Nothing Then Return -1
        If ar.Length = 0 Then Return -1
        If key.Length = 0 Then Return -1

        For i As Integer = 0 To ar.Length - key.Length
            Dim j = i
            Dim k = 0
            While ar(j) = key(k)
                If k = key.Length - 1 Then
                    Return i
                End If
                j += 1
                k += 1
            End While
        Next

        Return -1
    End Function

    ' -----------------------------------------------------------------------------
    ' formware type to send to the device (on the second byte only)
    ' -----------------------------------------------------------------------------
    Private Sub SendFirmType(ByVal Transact As Byte, ByVal FirmType As Byte)
        Dim CKS_byte(0) As Byte
        Dim one_byte(0) As Byte
        If COM_IsOpened() = False Then Exit Sub

        one_byte(0) = &H6 ' firm type command 
        CKS_byte(0) = one_byte(0)
        COM_Write(one_byte, 0, 1)

        one_byte(0) = Transact ' transaction byte "the next"
        CKS_byte(0) += one_byte(0)
        COM_Write(one_byte, 0, 1)

        one_byte(0) = FirmType ' here I send the firm Type to the Device
        CKS_byte(0) += one_byte(0)
        COM_Write(one_byte, 0, 1)

        COM_Write(CKS_byte, 0, 1)
        Form_Options.WriteLineToTextBox("FIRM TYPE --------------------- " & Transact.ToString)
        Threading.Thread.Sleep(10)
    End Sub

End Module
