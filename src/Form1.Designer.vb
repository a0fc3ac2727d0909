<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenAllAppsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseOpenedAppsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label_Port = New System.Windows.Forms.Label()
        Me.cmb_ComPort = New System.Windows.Forms.ComboBox()
        Me.Label_Speed = New System.Windows.Forms.Label()
        Me.cmb_ComSpeed = New System.Windows.Forms.ComboBox()
        Me.chk_Connect = New System.Windows.Forms.CheckBox()
        Me.lbl_Connection = New System.Windows.Forms.Label()
        Me.btn_Options = New System.Windows.Forms.Button()
        Me.lbl_FPS = New System.Windows.Forms.Label()
        Me.lbl_Working = New System.Windows.Forms.Label()
        Me.RTB = New DalleVo.ScriptRichTextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(640, 24)
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenAllAppsToolStripMenuItem, Me.CloseOpenedAppsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'OpenAllAppsToolStripMenuItem
        '
        Me.OpenAllAppsToolStripMenuItem.Name = "OpenAllAppsToolStripMenuItem"
        Me.OpenAllAppsToolStripMenuItem.Text = "Open all Pribevel apps"
        '
        'CloseOpenedAppsToolStripMenuItem
        '
        Me.CloseOpenedAppsToolStripMenuItem.Name = "CloseOpenedAppsToolStripMenuItem"
        Me.CloseOpenedAppsToolStripMenuItem.Text = "Close opened apps"
        '
        'Label_Port
        '
        Me.Label_Port.AutoSize = True
        Me.Label_Port.Location = New System.Drawing.Point(8, 34)
        Me.Label_Port.Name = "Label_Port"
        Me.Label_Port.Text = "Port"
        '
        'cmb_ComPort
        '
        Me.cmb_ComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cmb_ComPort.Location = New System.Drawing.Point(44, 30)
        Me.cmb_ComPort.Name = "cmb_ComPort"
        Me.cmb_ComPort.Size = New System.Drawing.Size(150, 21)
        '
        'Label_Speed
        '
        Me.Label_Speed.AutoSize = True
        Me.Label_Speed.Location = New System.Drawing.Point(204, 34)
        Me.Label_Speed.Name = "Label_Speed"
        Me.Label_Speed.Text = "Speed"
        '
        'cmb_ComSpeed
        '
        Me.cmb_ComSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cmb_ComSpeed.Location = New System.Drawing.Point(250, 30)
        Me.cmb_ComSpeed.Name = "cmb_ComSpeed"
        Me.cmb_ComSpeed.Size = New System.Drawing.Size(90, 21)
        '
        'chk_Connect
        '
        Me.chk_Connect.Appearance = System.Windows.Forms.Appearance.Button
        Me.chk_Connect.Location = New System.Drawing.Point(350, 28)
        Me.chk_Connect.Name = "chk_Connect"
        Me.chk_Connect.Size = New System.Drawing.Size(80, 24)
        Me.chk_Connect.Text = "Connect"
        Me.chk_Connect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_Connection
        '
        Me.lbl_Connection.AutoSize = True
        Me.lbl_Connection.Location = New System.Drawing.Point(440, 34)
        Me.lbl_Connection.Name = "lbl_Connection"
        Me.lbl_Connection.Text = "Not connected"
        '
        'btn_Options
        '
        Me.btn_Options.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_Options.Location = New System.Drawing.Point(556, 28)
        Me.btn_Options.Name = "btn_Options"
        Me.btn_Options.Size = New System.Drawing.Size(76, 24)
        Me.btn_Options.Text = "Options"
        '
        'lbl_FPS
        '
        Me.lbl_FPS.AutoSize = True
        Me.lbl_FPS.Location = New System.Drawing.Point(8, 62)
        Me.lbl_FPS.Name = "lbl_FPS"
        Me.lbl_FPS.Text = "FPS: 0"
        '
        'lbl_Working
        '
        Me.lbl_Working.AutoSize = True
        Me.lbl_Working.Location = New System.Drawing.Point(120, 62)
        Me.lbl_Working.Name = "lbl_Working"
        Me.lbl_Working.Text = "Working: 0"
        '
        'RTB
        '
        Me.RTB.AcceptsTab = True
        Me.RTB.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RTB.Font = New System.Drawing.Font("Courier New", 10.0!)
        Me.RTB.Location = New System.Drawing.Point(8, 84)
        Me.RTB.Name = "RTB"
        Me.RTB.Size = New System.Drawing.Size(624, 388)
        Me.RTB.WordWrap = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 100
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(Me.RTB)
        Me.Controls.Add(Me.lbl_Working)
        Me.Controls.Add(Me.lbl_FPS)
        Me.Controls.Add(Me.btn_Options)
        Me.Controls.Add(Me.lbl_Connection)
        Me.Controls.Add(Me.chk_Connect)
        Me.Controls.Add(Me.cmb_ComSpeed)
        Me.Controls.Add(Me.Label_Speed)
        Me.Controls.Add(Me.cmb_ComPort)
        Me.Controls.Add(Me.Label_Port)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "DalleVo"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenAllAppsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseOpenedAppsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label_Port As System.Windows.Forms.Label
    Friend WithEvents cmb_ComPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label_Speed As System.Windows.Forms.Label
    Friend WithEvents cmb_ComSpeed As System.Windows.Forms.ComboBox
    Friend WithEvents chk_Connect As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_Connection As System.Windows.Forms.Label
    Friend WithEvents btn_Options As System.Windows.Forms.Button
    Friend WithEvents lbl_FPS As System.Windows.Forms.Label
    Friend WithEvents lbl_Working As System.Windows.Forms.Label
    Friend WithEvents RTB As DalleVo.ScriptRichTextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
