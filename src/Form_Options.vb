Public Class Form_Options

    '----- Load and close
    Private Sub Form_Options_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        num_PageWritingTimeMS.Value = PageWritingTimeMS
        chk_TestIDReply.Checked = FastTimer_Calls_MotorID_Reply
        Timer1.Start()
    End Sub

    Private Sub Form_Options_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Timer1.Stop()
        FastTimer_Calls_MotorID_Reply = False
    End Sub

    '----- Log and progress of the firmware upload
    Friend Sub WriteLineToTextBox(ByVal s As String)
        TextBox1.AppendText(s & vbCrLf)
        TextBox1.Refresh()
    End Sub

    Friend Sub SetProgressBarMinMax(ByVal max As Integer)
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = Math.Max(max, 0)
    End Sub

    Friend Sub SetProgressBar(ByVal value As Integer)
        ' The bytes sent can pass the maximum taken from the HEX addresses.
        value = Math.Min(Math.Max(value, ProgressBar1.Minimum), ProgressBar1.Maximum)
        If value <> ProgressBar1.Value Then
            ProgressBar1.Value = value
            ProgressBar1.Refresh()
        End If
    End Sub

    '----- Motor ID
    Private Sub btn_SetID_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_SetID.Click
        MOTORS_SetDeviceIdentifier(CInt(num_IDEnable.Value), CInt(num_IDRegister.Value), CInt(num_MotorID.Value))
    End Sub

    Private Sub chk_TestIDReply_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_TestIDReply.CheckedChanged
        TestMotorID_LastReply = 0
        FastTimer_Calls_MotorID_Reply = chk_TestIDReply.Checked
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        ' The fast thread reads these and keeps the answer; it touches no form.
        TestMotorID = CInt(num_MotorID.Value)
        TestMotorID_Register = CInt(num_IDRegister.Value)
        If Not FastTimer_Calls_MotorID_Reply Then
            lbl_IDReply.Text = ""
        ElseIf TestMotorID_LastReply = 0 Then
            lbl_IDReply.Text = "No reply"
        Else
            lbl_IDReply.Text = "Reply: " & TestMotorID_LastReply.ToString
        End If
    End Sub

    '----- Serial number, reset, write protection
    Private Sub btn_WriteSerialNumber_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_WriteSerialNumber.Click
        MOTORS_WriteSerialNumber(CInt(num_SerialNumber.Value), txt_Password.Text)
    End Sub

    Private Sub btn_ResetMicro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_ResetMicro.Click
        MOTORS_ResetMicro()
    End Sub

    Private Sub btn_WriteProtectON_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_WriteProtectON.Click
        MOTORS_WriteProtectON()
    End Sub

    Private Sub btn_WriteProtectOFF_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_WriteProtectOFF.Click
        MOTORS_WriteProtectOFF()
    End Sub

    '----- Baud rate
    Private Sub cmb_NewBaudrate_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles cmb_NewBaudrate.DropDown
        ' Filled when opened: the script's baudrates may have changed since this window was shown.
        cmb_NewBaudrate.Items.Clear()
        For Each b As Integer In MOTORS.BaudRates
            cmb_NewBaudrate.Items.Add(b.ToString)
        Next
    End Sub

    Private Sub btn_BroadcastBaudrate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_BroadcastBaudrate.Click
        ' Form1's speed box must not reopen the port while the rates are being tried.
        Dim tmp As Boolean = EventsAreEnabled : EventsAreEnabled = False
        FastTimer_Stop()
        BroadcastBaudrate(Form1.cmb_ComPort.Text, StringToInt32(cmb_NewBaudrate.Text), CInt(num_IDEnable.Value))
        EventsAreEnabled = tmp
        ' Form1 goes on at the speed now in its box: the new one when it was broadcast.
        Form1.UpdateConnectionState()
    End Sub

    '----- Firmware
    Private Sub num_PageWritingTimeMS_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles num_PageWritingTimeMS.ValueChanged
        PageWritingTimeMS = CInt(num_PageWritingTimeMS.Value)
    End Sub

    Private Sub btn_FirmwareUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_FirmwareUpload.Click
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Return
        FirmwareFilePathAndName = OpenFileDialog1.FileName
        FastTimer_Stop()
        FirmwareUpload()
        FastTimer_Start()
    End Sub

End Class
