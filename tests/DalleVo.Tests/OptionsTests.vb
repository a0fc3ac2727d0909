''' <summary>The Options window, through its buttons, and the HEX reader's rules.</summary>
Public Class OptionsTests

    ' Three broadcast writes, then the new ID is read back; a wrong answer shows the error.
    <Fact>
    Public Sub SetID_WritesIDAndChecksReadBack()
        Connect()
        Options.num_IDEnable.Value = 24 : Options.num_IDRegister.Value = 3 : Options.num_MotorID.Value = 5
        ' Four packets are played; the only read is answered with 5, the ID just written, so no
        ' message box appears.
        Dim m = Motor(4, {5})
        Assert.Equal(0, Boxes(AddressOf Options.btn_SetID.PerformClick))
        ' Broadcast writes set the enable register to 0, register 3 to 5 and the enable register
        ' back to 1; then ID 5 is asked for one byte of register 3.
        Assert.Equal({Pk(&HFE, 3, 24, 0), Pk(&HFE, 3, 3, 5), Pk(&HFE, 3, 24, 1), Pk(5, 2, 3, 1)}, m.Result)
        m = Motor(4, {9})
        ' An answer of 9 differs from the written 5, so exactly one box is shown.
        Assert.Equal(1, Boxes(AddressOf Options.btn_SetID.PerformClick))
        ' Waits until all four packets are taken, so none is left on the line for the next test.
        m.Wait()
    End Sub

    <Fact>
    Public Sub SerialNumber_BroadcastsNumberAndPassword()
        Connect()
        Options.num_SerialNumber.Value = 123456 : Options.txt_Password.Text = "abc"
        Dim m = Motor(1)
        Options.btn_WriteSerialNumber.PerformClick()
        ' 123456 is 0001E240h, sent low byte first as 40 E2 01 00 after address 180; "abc" then
        ' fills a 12-byte field padded with zeros.
        Assert.Equal({Pk(&HFE, 3, 180, &H40, &HE2, 1, 0, 97, 98, 99, 0, 0, 0, 0, 0, 0, 0, 0, 0)}, m.Result)
    End Sub

    <Fact>
    Public Sub ResetMicro_Broadcasts()
        Connect()
        Dim m = Motor(1)
        Options.btn_ResetMicro.PerformClick()
        Assert.Equal({Pk(&HFE, 3, &H97, 253)}, m.Result)
    End Sub

    <Fact>
    Public Sub WriteProtect_OnAndOff()
        Connect()
        Dim m = Motor(2)
        Options.btn_WriteProtectON.PerformClick()
        Options.btn_WriteProtectOFF.PerformClick()
        Assert.Equal({Pk(&HFE, 3, &H96, 1), Pk(&HFE, 3, &H96, 0)}, m.Result)
    End Sub

    ' The new rate's index goes out at every other rate, then Form1 goes on at the new rate.
    <Fact>
    Public Sub BroadcastBaudrate_ThenGoesOnAtNewRate()
        ' The script's rate list is 1000000 then 115200, so the new rate's index is 0, and it is
        ' written to register 19.
        Connect({"baudrates ""1m 115200""", "baudrateregister 19"})
        Form1.cmb_ComPort.Text = "/tmp/dallevo_test_A"
        ConnectionEnabled = True
        Options.num_IDEnable.Value = 24 : Options.cmb_NewBaudrate.Text = "1000000"
        Dim m = Motor(3)
        Options.btn_BroadcastBaudrate.PerformClick()
        Assert.Equal({Pk(&HFE, 3, 24, 0), Pk(&HFE, 3, 19, 0), Pk(&HFE, 3, 24, 1)}, m.Result)
        ' Module_COM's private shared ComPort is read by reflection to check the rate and open
        ' state the port really has.
        Dim port = DirectCast(GetType(Module_COM).GetProperty("ComPort", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IO.Ports.SerialPort)
        Assert.Equal({"1000000", "1000000", "True"}, {Form1.cmb_ComSpeed.Text, port.BaudRate.ToString, port.IsOpen.ToString})
        ' Disabled and closed again so the next test starts from Connect alone.
        ConnectionEnabled = False
        Form1.UpdateConnectionState()
    End Sub

    ''' <summary>
    ''' The bad-file test shows that an upload sends nothing unless these 16 bytes sit at address
    ''' 2000h.
    ''' </summary>
    Private Shared ReadOnly Signature() As Byte = {90, 227, 134, 180, 223, 158, 252, 221, 187, 126, 61, 18, 199, 37, 222, 154}

    ''' <summary>Writes an Intel HEX file of (address, type, data) records and names it for the upload.</summary>
    Private Shared Sub HexFile(ParamArray records()() As Integer)
        Dim lines As New List(Of String)
        For Each r In records
            ' Record bytes are count, address high and low, type, data, then a checksum making the
            ' total 0 mod 256: {3, 0, 4} gives :0100030004F8.
            Dim b As New List(Of Integer) From {r.Length - 2, r(0) \ 256, r(0) Mod 256, r(1)}
            b.AddRange(r.Skip(2))
            b.Add((256 - b.Sum Mod 256) Mod 256)
            lines.Add(":" & String.Concat(b.Select(Function(x) x.ToString("X2"))))
        Next
        FirmwareFilePathAndName = IO.Path.Combine(IO.Path.GetTempPath(), "dallevo_test.hex")
        IO.File.WriteAllLines(FirmwareFilePathAndName, lines)
    End Sub

    Private Shared Function Frame(ByVal ParamArray b() As Byte) As Byte()
        ' Loader frames end in the plain byte sum mod 256, not the inverted sum the motor packets
        ' use.
        Return b.Concat({CByte(b.Sum(Function(x) CInt(x)) Mod 256)}).ToArray
    End Function

    Private Shared Function Row(ByVal transact As Byte, ByVal address As Integer, ByVal ParamArray data() As Byte) As Byte()
        ' Code 2, transaction, little-endian 4-byte address, then 256 data bytes with the unused
        ' ones set to 255.
        Return Frame({CByte(2), transact}.Concat(BitConverter.GetBytes(address)).Concat(data).Concat(Enumerable.Repeat(CByte(255), 256 - data.Length)).ToArray)
    End Function

    ' Start sequence, firm type, erase, each written page once in address order, set and go.
    <Fact>
    Public Sub FirmwareUpload_SendsPagesOnceInOrder()
        Connect()
        ' Data 1 2 3 at 0 and 4 at 3, the signature and 7 1 0 at 2000h, a type 4 record for 0001h,
        ' 9 at 100h, then end of file.
        HexFile({0, 0, 1, 2, 3}, {3, 0, 4}, {&H2000, 0}.Concat(Signature.Select(Function(x) CInt(x))).Concat({7, 1, 0}).ToArray,
                {0, 4, 0, 1}, {&H100, 0, 9}, {0, 1})
        ' Both records at 0 share one row, the type 4 record makes the last row 10100h, firm type
        ' 7 equals the byte after the signature, and transactions run 0 to 5.
        Dim expected() As Byte = New Byte() {40, 211, 77, 142, 17, 192, 229, 115, 16, 10, 198, 118, 172, 78, 159, 132}.
            Concat(Frame(6, 0, 7)).Concat(Frame(1, 1)).Concat(Row(2, 0, 1, 2, 3, 4)).
            Concat(Row(3, &H2000, Signature.Concat({CByte(7), CByte(1), CByte(0)}).ToArray)).
            Concat(Row(4, &H10100, 9)).Concat(Frame(3, 5)).ToArray
        ' Read on another thread, since FirmwareUpload returns only after writing everything.
        Dim far = Tasks.Task.Run(Function() Take(expected.Length))
        FirmwareUpload()
        Assert.Equal(expected, far.Result)
        Assert.Contains("SET and GO", Options.TextBox1.Text)
        Assert.True(Quiet())
    End Sub

    <Fact>
    Public Sub FirmwareUpload_BadFilesSendNothing()
        Connect()
        Dim sig() As Integer = Signature.Select(Function(x) CInt(x)).ToArray
        ' Four files are rejected: signature at 1F00h, only two bytes at 2000h, an extra record
        ' whose checksum FF should be FE, and one claiming 16 bytes but holding one.
        HexFile({&H1F00, 0}.Concat(sig).ToArray)
        FirmwareUpload()
        HexFile({&H2000, 0, 1, 2})
        FirmwareUpload()
        HexFile({&H2000, 0}.Concat(sig).ToArray)
        IO.File.AppendAllText(FirmwareFilePathAndName, ":0100000001FF" & vbLf)
        FirmwareUpload()
        HexFile({&H2000, 0}.Concat(sig).ToArray)
        IO.File.AppendAllText(FirmwareFilePathAndName, ":10003000E0E7" & vbLf)
        FirmwareUpload()
        Assert.True(Quiet())
    End Sub

    ' The fast thread asks the motor for its ID register; the window shows the answer.
    <Fact>
    Public Sub TestIDReply_ShowsMotorsAnswer()
        Connect()
        Options.num_MotorID.Value = 2 : Options.num_IDRegister.Value = 3
        Options.chk_TestIDReply.Checked = True
        ' Waits for the window's timer to copy the ID into TestMotorID, so the fast thread asks
        ' motor 2.
        Pump(Function() TestMotorID = 2)
        ' Six answers cover several polls that may come before the label changes.
        Dim m = Motor(6, {2}, {2}, {2}, {2}, {2}, {2})
        FastTimer_Start()
        Assert.True(Pump(Function() Options.lbl_IDReply.Text = "Reply: 2"))
        ' The first request reads one byte of register 3 from ID 2.
        Assert.Equal(Pk(2, 2, 3, 1), m.Result(0))
        Options.chk_TestIDReply.Checked = False
        FastTimer_Stop()
    End Sub

End Class
