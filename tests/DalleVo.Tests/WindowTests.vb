''' <summary>The main window: start, boxes, connection, statistics, commands, enable slot, Tools.</summary>
Public Class WindowTests

    ''' <summary>
    ''' Close, then Show, runs the form's close and load code again; DoEvents lets those run before
    ''' the test goes on.
    ''' </summary>
    Private Shared Sub Reopen()
        Form1.Close()
        Form1.Show()
        Application.DoEvents()
    End Sub

    ' Load resets the multi-turn values and fills the boxes; the last run comes back.
    <Fact>
    Public Sub Start_FillsBoxesAndRestoresLastRun()
        ' Removing the last-run file makes the first reopen start with no saved state.
        IO.File.Delete(IO.Path.Combine(Application.StartupPath, "DalleVo_LastRun.txt"))
        MultiTurn_OldValue(3) = 5
        Reopen()
        ' Load puts each multi-turn value back to Single.MinValue, the same value the reset
        ' command leaves.
        Assert.Equal(Single.MinValue, MultiTurn_OldValue(3))
        Assert.Equal(COM_GetPortNames(), Form1.cmb_ComPort.Items.Cast(Of String))
        Assert.Equal(18, Form1.cmb_ComSpeed.Items.Count)
        Form1.cmb_ComSpeed.Text = "115200"
        Script("baudrates ""1m 115200""")
        ' The baudrates line replaces the 18 default speeds, and the chosen 115200 stays because
        ' it is in the new list.
        Assert.Equal({"1000000", "115200"}, Form1.cmb_ComSpeed.Items.Cast(Of String))
        Assert.Equal("115200", Form1.cmb_ComSpeed.Text)
        Form1.cmb_ComPort.Text = "/tmp/typed"
        Reopen()
        ' A close saves the port text, speed and script, and the next load restores all three,
        ' even a port name that is not in the port list.
        Assert.Equal({"/tmp/typed", "115200", "baudrates ""1m 115200"""}, {Form1.cmb_ComPort.Text, Form1.cmb_ComSpeed.Text, Form1.RTB.Text})
        Form1.Close()
    End Sub

    ' Connect opens the port and starts the fast thread; a bad port shows; a new port reopens.
    <Fact>
    Public Sub Connect_OpensStartsAndCloses()
        Connect({"slot 1 to dxp1 2 30-2"})
        Form1.cmb_ComPort.Text = "/tmp/dallevo_test_A"
        Form1.cmb_ComSpeed.Text = "1000000"
        ConnectionEnabled = True
        WriteSlot(1, 3)
        Dim m = Motor(1)
        Form1.UpdateConnectionState()
        ' The connection pass writes slot 1's 3 as 03 00 to device 2.
        Assert.Equal({Pk(2, 3, 30, 3, 0)}, m.Result)
        Assert.Equal("Connected", Form1.lbl_Connection.Text)
        ' With events enabled, changing the port text alone triggers a reconnect; a port that does
        ' not open leaves the connection closed and says so.
        EventsAreEnabled = True
        Form1.cmb_ComPort.Text = "/tmp/no_such_port"
        Assert.False(COM_IsOpened())
        Assert.Equal("Port did not open", Form1.lbl_Connection.Text)
        ConnectionEnabled = False
        Form1.UpdateConnectionState()
        Assert.Equal("Not connected", Form1.lbl_Connection.Text)
        Assert.True(Quiet())
    End Sub

    ' The window's timer shows FPS and writes it to its slot; a slot switches the connection.
    <Fact>
    Public Sub Timer_WritesFpsAndFollowsEnableSlot()
        Form1.Show()
        Connect({"fps to slot 20", "slot 5 to enable", "dxp1 2 36-2 to slot 2"})
        COM_Close()
        Form1.cmb_ComPort.Text = "/tmp/dallevo_test_A"
        Form1.cmb_ComSpeed.Text = "1000000"
        ' The form must be shown for its timer to run. Slot 5 holding 1 opens the closed port, and
        ' slot 20 turning positive shows the FPS being written.
        WriteSlot(20, 0) : WriteSlot(5, 1)
        Dim m = Motor(8)
        Assert.True(Pump(Function() ReadSlot(20) > 0))
        Assert.True(ConnectionEnabled And COM_IsOpened())
        Assert.NotEqual("FPS: 0", Form1.lbl_FPS.Text)
        m.Wait()
        ' Writing 0 to the enable slot closes the port on a later timer tick.
        WriteSlot(5, 0)
        Assert.True(Pump(Function() Not COM_IsOpened()))
        Form1.Close()
    End Sub

    ' The text commands of the command slot, on the fast thread and on the window.
    <Fact>
    Public Sub TextCommands_RunAndClearTheSlot()
        Script("commands from slot 21")
        COM_Close()
        FastTimer_Start()
        Dim Command = Sub(c As String)
                          WriteString(21, c)
                          ' The command is done once the fast thread clears slot 21, so Command
                          ' waits for the empty string.
                          Pump(Function() ReadString(21) = "")
                      End Sub
        Positions(2) = 2.5F
        Command("calibrate motor 2 to 10")
        ' Calibrating to 10 from position 2.5 stores 10 - 2.5 = 7.5.
        Assert.Equal(7.5F, Calibrations(2))
        Command("ResetAllCalibrationValues")
        Assert.Equal(0F, Calibrations(2))
        MultiTurn_OldValue(2) = 5
        Command("resetallmultiturnvalues")
        Assert.Equal(Single.MinValue, MultiTurn_OldValue(2))
        ' A calibrate command with no target value shows exactly one box.
        Assert.Equal(1, Boxes(Sub() Command("calibrate motor 2")))
        ' With the fast thread stopped, the remaining commands run only through the window's own
        ' decoder, which handles connection and window commands.
        FastTimer_Stop()
        Form1.cmb_ComPort.Text = "/tmp/dallevo_test_A"
        WriteString(21, "enableconnection") : DecodeSlotTextCommands_FromForm1()
        Assert.True(COM_IsOpened())
        WriteString(21, "disableconnection") : DecodeSlotTextCommands_FromForm1()
        Assert.False(COM_IsOpened())
        Form1.WindowState = FormWindowState.Minimized
        WriteString(21, "showwindow") : DecodeSlotTextCommands_FromForm1()
        Assert.Equal(FormWindowState.Normal, Form1.WindowState)
        WriteString(21, "jump")
        Assert.Equal(1, Boxes(AddressOf DecodeSlotTextCommands_FromForm1))
        ' An unknown command shows one box, and the slot is still cleared.
        Assert.Equal("", ReadString(21))
    End Sub

    ' The Tools menu opens the suite's programs under the program's folder and closes them.
    <Fact>
    Public Sub ToolsMenu_OpensAndClosesSuitePrograms()
        Dim dir As String = IO.Path.Combine(Application.StartupPath, "suite")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "w.c"), "#include <unistd.h>" & vbLf & "int main(){sleep(60);return 0;}")
        ' A native program that sleeps 60 seconds is built into the suite folder so the menu has a
        ' long-running process to start and then close.
        Process.Start("gcc", "-o " & dir & "/Pribevel_Sleeper.exe " & dir & "/w.c").WaitForExit()
        Form1.Show()
        Form1.OpenAllAppsToolStripMenuItem.PerformClick()
        ' Opening must start exactly one instance, and closing must end it.
        Assert.True(Pump(Function() Process.GetProcessesByName("Pribevel_Sleeper").Length = 1))
        Form1.CloseOpenedAppsToolStripMenuItem.PerformClick()
        Assert.True(Pump(Function() Process.GetProcessesByName("Pribevel_Sleeper").Length = 0))
        Form1.Close()
    End Sub

End Class
