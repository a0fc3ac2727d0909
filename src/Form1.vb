''' <summary>
''' Main window: on load it fills the port list and takes port, speed and script from the last-run
''' file, and on close it stops both timers, closes the port and writes them back. Each script edit
''' rebuilds the transfer lists and the speed items but keeps the chosen speed. The connect box, a
''' port or speed change while enabled, and the enable slot read on each Timer1 tick all lead to
''' UpdateConnectionState. That method runs the fast timer only if the port opened. EventsAreEnabled
''' is False while code sets the boxes, so their handlers start no reconnect.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Port, speed and script of the last run: one plain file beside the program.
    ''' </summary>
    Private ReadOnly LastRunFile As String = IO.Path.Combine(Application.StartupPath, "DalleVo_LastRun.txt")

    '----- Load and close
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Stays False until the end of Load, so filling the boxes below reconnects nothing through
        ' their TextChanged handlers.
        EventsAreEnabled = False
        MOTORS_ResetAllMultiturnValues()
        cmb_ComPort.Items.AddRange(COM_GetPortNames())
        If IO.File.Exists(LastRunFile) Then
            Dim lines() As String = IO.File.ReadAllLines(LastRunFile)
            If lines.Length > 0 Then cmb_ComPort.Text = lines(0)
            If lines.Length > 1 Then cmb_ComSpeed.Text = lines(1)
            If lines.Length > 2 Then
                Dim script(lines.Length - 3) As String
                Array.Copy(lines, 2, script, 0, script.Length)
                RTB.Lines = script
            End If
        End If
        ' Run here too, so the transfer lists and the speed items exist even when no script was
        ' loaded; the speed box needs its items before its first one is picked below.
        ScriptChanged()
        If cmb_ComPort.Text = "" Then cmb_ComPort.SelectedIndex = 0
        If cmb_ComSpeed.Text = "" Then cmb_ComSpeed.SelectedIndex = 0
        ' Load never sets ConnectionEnabled, so the port is not opened at start, whatever was
        ' saved.
        ShowConnectionState()
        EventsAreEnabled = True
        Timer1.Start()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Both timers stop before the port closes, so no tick uses it afterwards.
        Timer1.Stop()
        FastTimer_Stop()
        COM_Close()
        ' A failed save, such as in an unwritable program folder, is dropped so the window still
        ' closes.
        Try
            Dim lines As New List(Of String) From {cmb_ComPort.Text, cmb_ComSpeed.Text}
            lines.AddRange(RTB.Lines)
            IO.File.WriteAllLines(LastRunFile, lines)
        Catch
        End Try
    End Sub

    '----- Script
    Private Sub RTB_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RTB.TextChanged
        ScriptChanged()
    End Sub

    Private Sub ScriptChanged()
        RTB_Lines = RTB.Lines
        ReinitTransferLists(RTB_Lines)
        ' The speed list may change with the script's baudrates; the chosen speed stays.
        Dim speed As String = cmb_ComSpeed.Text
        ' The old flag is put back rather than set to True, because Load calls this while events
        ' must stay off.
        Dim tmp As Boolean = EventsAreEnabled : EventsAreEnabled = False
        SetBaudrateComboItems()
        cmb_ComSpeed.Text = speed
        EventsAreEnabled = tmp
    End Sub

    '----- Connection
    Friend Sub UpdateConnectionState()
        ' An enabled port that fails to open is closed again, the fast timer stays stopped and the
        ' label reads "Port did not open".
        FastTimer_Stop()
        If ConnectionEnabled Then COM_Open(cmb_ComPort.Text, StringToInt32(cmb_ComSpeed.Text))
        If ConnectionEnabled And COM_IsOpened() Then
            FastTimer_Start()
        Else
            COM_Close()
        End If
        ShowConnectionState()
    End Sub

    Private Sub ShowConnectionState()
        ' Without this, setting Checked would call UpdateConnectionState again through the box's
        ' handler.
        Dim tmp As Boolean = EventsAreEnabled : EventsAreEnabled = False
        chk_Connect.Checked = ConnectionEnabled
        EventsAreEnabled = tmp
        If COM_IsOpened() Then
            lbl_Connection.Text = "Connected"
            lbl_Connection.ForeColor = Color.DarkGreen
        ElseIf ConnectionEnabled Then
            lbl_Connection.Text = "Port did not open"
            lbl_Connection.ForeColor = Color.Red
        Else
            lbl_Connection.Text = "Not connected"
            lbl_Connection.ForeColor = SystemColors.ControlText
        End If
    End Sub

    Private Sub chk_Connect_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Connect.CheckedChanged
        If Not EventsAreEnabled Then Return
        ConnectionEnabled = chk_Connect.Checked
        UpdateConnectionState()
    End Sub

    Private Sub cmb_ComPortOrSpeed_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmb_ComPort.TextChanged, cmb_ComSpeed.TextChanged
        ' A new port or speed while connected reopens.
        If EventsAreEnabled And ConnectionEnabled Then UpdateConnectionState()
    End Sub

    '----- Timer
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Statistics_Update()
        lbl_FPS.Text = "FPS: " & Stat_FPS.ToString("0")
        lbl_Working.Text = "Working: " & Stat_Working.ToString("0")
        If SlotForFPS > 0 Then WriteSlot(SlotForFPS, CSng(Stat_FPS))
        If SlotForExternalCommands > 0 Then DecodeSlotTextCommands_FromForm1()
        UpdateSectionSelector()
        If SlotToEnable > 0 Then
            ' 0.5 is the threshold: a slot of 0.7 connects, 0.3 disconnects, and NaN compares
            ' False and disconnects.
            Dim enable As Boolean = ReadSlot(SlotToEnable) >= 0.5
            ' Acted on only when it differs, so the port is not reopened every tick.
            If enable <> ConnectionEnabled Then
                ConnectionEnabled = enable
                UpdateConnectionState()
            End If
        End If
    End Sub

    '----- Options and tools
    Private Sub btn_Options_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_Options.Click
        Form_Options.Show()
        Form_Options.BringToFront()
    End Sub

    Private Sub OpenAllAppsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenAllAppsToolStripMenuItem.Click
        OpenAllThereminicApps()
    End Sub

    Private Sub CloseOpenedAppsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseOpenedAppsToolStripMenuItem.Click
        CloseAllOpenedProcesses()
    End Sub

End Class
