<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form_Options
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label_IDEnable = New System.Windows.Forms.Label()
        Me.num_IDEnable = New System.Windows.Forms.NumericUpDown()
        Me.Label_IDRegister = New System.Windows.Forms.Label()
        Me.num_IDRegister = New System.Windows.Forms.NumericUpDown()
        Me.Label_MotorID = New System.Windows.Forms.Label()
        Me.num_MotorID = New System.Windows.Forms.NumericUpDown()
        Me.btn_SetID = New System.Windows.Forms.Button()
        Me.chk_TestIDReply = New System.Windows.Forms.CheckBox()
        Me.lbl_IDReply = New System.Windows.Forms.Label()
        Me.Label_SerialNumber = New System.Windows.Forms.Label()
        Me.num_SerialNumber = New System.Windows.Forms.NumericUpDown()
        Me.Label_Password = New System.Windows.Forms.Label()
        Me.txt_Password = New System.Windows.Forms.TextBox()
        Me.btn_WriteSerialNumber = New System.Windows.Forms.Button()
        Me.btn_ResetMicro = New System.Windows.Forms.Button()
        Me.btn_WriteProtectON = New System.Windows.Forms.Button()
        Me.btn_WriteProtectOFF = New System.Windows.Forms.Button()
        Me.Label_NewBaudrate = New System.Windows.Forms.Label()
        Me.cmb_NewBaudrate = New System.Windows.Forms.ComboBox()
        Me.btn_BroadcastBaudrate = New System.Windows.Forms.Button()
        Me.btn_FirmwareUpload = New System.Windows.Forms.Button()
        Me.Label_PageWritingTimeMS = New System.Windows.Forms.Label()
        Me.num_PageWritingTimeMS = New System.Windows.Forms.NumericUpDown()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.num_IDEnable, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num_IDRegister, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num_MotorID, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num_SerialNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num_PageWritingTimeMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label_IDEnable
        '
        Me.Label_IDEnable.AutoSize = True
        Me.Label_IDEnable.Location = New System.Drawing.Point(8, 12)
        Me.Label_IDEnable.Text = "ID enable register"
        '
        'num_IDEnable
        '
        Me.num_IDEnable.Location = New System.Drawing.Point(130, 10)
        Me.num_IDEnable.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.num_IDEnable.Size = New System.Drawing.Size(60, 20)
        '
        'Label_IDRegister
        '
        Me.Label_IDRegister.AutoSize = True
        Me.Label_IDRegister.Location = New System.Drawing.Point(8, 38)
        Me.Label_IDRegister.Text = "ID register"
        '
        'num_IDRegister
        '
        Me.num_IDRegister.Location = New System.Drawing.Point(130, 36)
        Me.num_IDRegister.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.num_IDRegister.Size = New System.Drawing.Size(60, 20)
        Me.num_IDRegister.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label_MotorID
        '
        Me.Label_MotorID.AutoSize = True
        Me.Label_MotorID.Location = New System.Drawing.Point(8, 64)
        Me.Label_MotorID.Text = "Motor ID"
        '
        'num_MotorID
        '
        Me.num_MotorID.Location = New System.Drawing.Point(130, 62)
        Me.num_MotorID.Maximum = New Decimal(New Integer() {253, 0, 0, 0})
        Me.num_MotorID.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.num_MotorID.Size = New System.Drawing.Size(60, 20)
        Me.num_MotorID.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btn_SetID
        '
        Me.btn_SetID.Location = New System.Drawing.Point(200, 60)
        Me.btn_SetID.Size = New System.Drawing.Size(90, 24)
        Me.btn_SetID.Text = "Set ID"
        '
        'chk_TestIDReply
        '
        Me.chk_TestIDReply.AutoSize = True
        Me.chk_TestIDReply.Location = New System.Drawing.Point(300, 64)
        Me.chk_TestIDReply.Text = "Test ID reply"
        '
        'lbl_IDReply
        '
        Me.lbl_IDReply.AutoSize = True
        Me.lbl_IDReply.Location = New System.Drawing.Point(400, 65)
        '
        'Label_SerialNumber
        '
        Me.Label_SerialNumber.AutoSize = True
        Me.Label_SerialNumber.Location = New System.Drawing.Point(8, 100)
        Me.Label_SerialNumber.Text = "Serial number"
        '
        'num_SerialNumber
        '
        Me.num_SerialNumber.Location = New System.Drawing.Point(130, 98)
        Me.num_SerialNumber.Maximum = New Decimal(New Integer() {Integer.MaxValue, 0, 0, 0})
        Me.num_SerialNumber.Size = New System.Drawing.Size(100, 20)
        '
        'Label_Password
        '
        Me.Label_Password.AutoSize = True
        Me.Label_Password.Location = New System.Drawing.Point(240, 100)
        Me.Label_Password.Text = "Password"
        '
        'txt_Password
        '
        Me.txt_Password.Location = New System.Drawing.Point(300, 98)
        Me.txt_Password.MaxLength = 12
        Me.txt_Password.Size = New System.Drawing.Size(100, 20)
        '
        'btn_WriteSerialNumber
        '
        Me.btn_WriteSerialNumber.Location = New System.Drawing.Point(410, 96)
        Me.btn_WriteSerialNumber.Size = New System.Drawing.Size(130, 24)
        Me.btn_WriteSerialNumber.Text = "Write serial number"
        '
        'btn_ResetMicro
        '
        Me.btn_ResetMicro.Location = New System.Drawing.Point(8, 132)
        Me.btn_ResetMicro.Size = New System.Drawing.Size(110, 24)
        Me.btn_ResetMicro.Text = "Reset micro"
        '
        'btn_WriteProtectON
        '
        Me.btn_WriteProtectON.Location = New System.Drawing.Point(130, 132)
        Me.btn_WriteProtectON.Size = New System.Drawing.Size(130, 24)
        Me.btn_WriteProtectON.Text = "Write protect ON"
        '
        'btn_WriteProtectOFF
        '
        Me.btn_WriteProtectOFF.Location = New System.Drawing.Point(270, 132)
        Me.btn_WriteProtectOFF.Size = New System.Drawing.Size(130, 24)
        Me.btn_WriteProtectOFF.Text = "Write protect OFF"
        '
        'Label_NewBaudrate
        '
        Me.Label_NewBaudrate.AutoSize = True
        Me.Label_NewBaudrate.Location = New System.Drawing.Point(8, 172)
        Me.Label_NewBaudrate.Text = "New baud rate"
        '
        'cmb_NewBaudrate
        '
        Me.cmb_NewBaudrate.Location = New System.Drawing.Point(130, 168)
        Me.cmb_NewBaudrate.Size = New System.Drawing.Size(100, 21)
        '
        'btn_BroadcastBaudrate
        '
        Me.btn_BroadcastBaudrate.Location = New System.Drawing.Point(240, 166)
        Me.btn_BroadcastBaudrate.Size = New System.Drawing.Size(160, 24)
        Me.btn_BroadcastBaudrate.Text = "Broadcast baud rate"
        '
        'btn_FirmwareUpload
        '
        Me.btn_FirmwareUpload.Location = New System.Drawing.Point(8, 206)
        Me.btn_FirmwareUpload.Size = New System.Drawing.Size(150, 24)
        Me.btn_FirmwareUpload.Text = "Upload firmware..."
        '
        'Label_PageWritingTimeMS
        '
        Me.Label_PageWritingTimeMS.AutoSize = True
        Me.Label_PageWritingTimeMS.Location = New System.Drawing.Point(170, 211)
        Me.Label_PageWritingTimeMS.Text = "Page writing time (ms)"
        '
        'num_PageWritingTimeMS
        '
        Me.num_PageWritingTimeMS.Location = New System.Drawing.Point(300, 208)
        Me.num_PageWritingTimeMS.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.num_PageWritingTimeMS.Size = New System.Drawing.Size(60, 20)
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 240)
        Me.ProgressBar1.Size = New System.Drawing.Size(544, 16)
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(8, 262)
        Me.TextBox1.Multiline = True
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(544, 200)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Intel HEX (*.hex)|*.hex|All files (*.*)|*.*"
        '
        'Timer1
        '
        Me.Timer1.Interval = 200
        '
        'Form_Options
        '
        Me.ClientSize = New System.Drawing.Size(560, 470)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label_IDEnable, Me.num_IDEnable, Me.Label_IDRegister, Me.num_IDRegister, Me.Label_MotorID, Me.num_MotorID, Me.btn_SetID, Me.chk_TestIDReply, Me.lbl_IDReply, Me.Label_SerialNumber, Me.num_SerialNumber, Me.Label_Password, Me.txt_Password, Me.btn_WriteSerialNumber, Me.btn_ResetMicro, Me.btn_WriteProtectON, Me.btn_WriteProtectOFF, Me.Label_NewBaudrate, Me.cmb_NewBaudrate, Me.btn_BroadcastBaudrate, Me.btn_FirmwareUpload, Me.Label_PageWritingTimeMS, Me.num_PageWritingTimeMS, Me.ProgressBar1, Me.TextBox1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Form_Options"
        Me.Text = "DalleVo options"
        CType(Me.num_IDEnable, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num_IDRegister, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num_MotorID, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num_SerialNumber, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num_PageWritingTimeMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents Label_IDEnable As System.Windows.Forms.Label
    Friend WithEvents num_IDEnable As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label_IDRegister As System.Windows.Forms.Label
    Friend WithEvents num_IDRegister As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label_MotorID As System.Windows.Forms.Label
    Friend WithEvents num_MotorID As System.Windows.Forms.NumericUpDown
    Friend WithEvents btn_SetID As System.Windows.Forms.Button
    Friend WithEvents chk_TestIDReply As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_IDReply As System.Windows.Forms.Label
    Friend WithEvents Label_SerialNumber As System.Windows.Forms.Label
    Friend WithEvents num_SerialNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label_Password As System.Windows.Forms.Label
    Friend WithEvents txt_Password As System.Windows.Forms.TextBox
    Friend WithEvents btn_WriteSerialNumber As System.Windows.Forms.Button
    Friend WithEvents btn_ResetMicro As System.Windows.Forms.Button
    Friend WithEvents btn_WriteProtectON As System.Windows.Forms.Button
    Friend WithEvents btn_WriteProtectOFF As System.Windows.Forms.Button
    Friend WithEvents Label_NewBaudrate As System.Windows.Forms.Label
    Friend WithEvents cmb_NewBaudrate As System.Windows.Forms.ComboBox
    Friend WithEvents btn_BroadcastBaudrate As System.Windows.Forms.Button
    Friend WithEvents btn_FirmwareUpload As System.Windows.Forms.Button
    Friend WithEvents Label_PageWritingTimeMS As System.Windows.Forms.Label
    Friend WithEvents num_PageWritingTimeMS As System.Windows.Forms.NumericUpDown
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
