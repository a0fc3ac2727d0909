''' <summary>
''' Parses a configuration text into a list of transfer operations and runs that list repeatedly on
''' a background thread, moving values between numbered slots, a serial link to motor devices and a
''' read buffer. ReinitTransferLists reads settings in a first pass and builds TransferData_List in
''' a second, and UpdateSectionSelector rebuilds the list when the section slot changes value.
''' FastTimer_Start launches FastThread_Execute, which calls ReadWriteRegisters every
''' LoopTimeMillisec until FastTimer_Stop sets StopThreadFlag. Statistics_Update turns the packet
''' and frame counts into a working level and a smoothed frames-per-second figure. Text commands
''' written to a slot are split between the worker thread (calibration and resets) and the form
''' (connection and window commands), and each handler leaves the other's commands in place.
''' </summary>
Module TransferFunctions

  ''' <summary>
  ''' Per-motor tables indexed by motor number; configuration fills entries 0 to 253, and motor
  ''' number 254 in a line means all of them at once.
  ''' </summary>
  Friend StepsPerUnits_Send(255) As Single
  Friend StepsPerUnits_Receive(255) As Single
  Friend CurrentMultipliers(255) As Single
  Friend Destinations(255) As Single
  Friend Positions(255) As Single
  ''' <summary>
  ''' Offset per motor, set by the calibrate text command as target value minus current position.
  ''' </summary>
  Friend Calibrations(255) As Single
  Friend MultiTurn_Accumulator(255) As Integer
  Friend MultiTurn_OldValue(255) As Single

  Private LoopTimeMillisec As Integer = 1
  ''' <summary>
  ''' Section filtering is active only when this is above zero; -1 turns it off.
  ''' </summary>
  Private SectionSelectorSlot As Integer = -1
  Private ActualSection As Integer
  ''' <summary>
  ''' Last value read from the section selector slot; while filtering, lines under a section header
  ''' other than this one, or other than section 0, are dropped.
  ''' </summary>
  Private ActualSectionSlotValue As Integer
  Friend SlotToEnable As Integer = -1
  Friend SlotForFPS As Integer = -1
  Friend SlotForExternalCommands As Integer = -1
  Friend DisableReturnPackets As Boolean = False

  ''' <summary>
  ''' Device of the most recent dxp1 buffer line; buffer-to-slot lines that follow reuse it. It is
  ''' not reset on rebuild, so a buffer line before any dxp1 line takes whatever device was left,
  ''' initially 0.
  ''' </summary>
  Private LastBufferDevice As Byte = 0

  Friend Enum TransferTypes
    SerialToSlot
    SlotToSerial
    ImmediateToSerial
    SerialToBuffer
    BufferToSlot
    Action
    Sync
  End Enum

  ''' <summary>
  ''' Built by ReinitTransferLists and walked by ReadWriteRegisters on the worker thread.
  ''' </summary>
  Private TransferData_List As New List(Of TransferData)

  Friend TransferDataAccumulator As New List(Of TransferData)

  Friend FastTimer_Calls_MotorID_Reply As Boolean = False


  ''' <summary>
  ''' One parsed transfer line. Slot is -1 for immediate writes, Options holds the upper-cased
  ''' trailing word when a line has one, and Executed lets an immediate write run once per build,
  ''' since each rebuild creates fresh objects.
  ''' </summary>
  Friend Class TransferData
    Public TransferType As TransferTypes
    Public Slot As Integer
    Public Device, Address, NumBytes As Byte
    Public OldValue As Single
    Public Options As String
    Public ImmediateValue As Single
    Public Executed As Boolean = False

    Public Sub New(ByVal TransferType As TransferTypes, ByVal Slot As Integer, ByVal Device As Byte, ByVal Address As Byte, ByVal NumBytes As Byte, Optional ByVal Options As String = "", Optional ByVal ImmediateValue As Single = 0)
      Me.TransferType = TransferType
      Me.Slot = Slot
      Me.Device = Device
      Me.Address = Address
      Me.NumBytes = NumBytes
      ' Int32.MinValue lies far from any real slot value, so the first change test in
      ' ReadWriteRegisters always passes and the value is sent once.
      Me.OldValue = Int32.MinValue
      Me.Options = Options
      Me.ImmediateValue = ImmediateValue
    End Sub
  End Class

#Region " Create or update the Transfer List from the string-list "

  ''' <summary>
  ''' Works in two passes: the first reads settings by token count after resetting them to defaults,
  ''' so a setting removed from the text falls back; the second builds the transfer list, stopping
  ''' at an end line.
  ''' </summary>
  Friend Sub ReinitTransferLists(ByVal la() As String)

    ' ------------------------------------------------------
    ' ----------------- read initialization values
    SectionSelectorSlot = -1
    MOTORS.BaudRates = New Integer() {}
    MOTORS.BaudRateRegisterIndex = -1
    ActualSection = 0
    DisableReturnPackets = False
    ReDim StepsPerUnits_Send(255)
    ReDim StepsPerUnits_Receive(255)
    ReDim CurrentMultipliers(255)
    SlotToEnable = -1
    SlotForFPS = -1
    SlotForExternalCommands = -1
    Dim Ls() As String

    For Each sb In la
      Ls = Form1.RTB.Tokenize(sb)
      Select Case Ls.Length
        Case 1
          Select Case Ls(0)
            Case "disablereturnpackets" : DisableReturnPackets = True
          End Select
        Case 2
          Select Case Ls(0)
            Case "baudrates" : If ValidLine_BaudRates(Ls) Then MOTORS.BaudRates = GetBaudRatesArray(Ls)
            Case "baudrateregister" : If ValidLine_BaudRateRegister(Ls) Then MOTORS.BaudRateRegisterIndex = StringToInt32(Ls(1))
            Case "looptimemillisec" : If ValidLoopTimeMillisec(Ls(1)) Then LoopTimeMillisec = StringToInt32(Ls(1))
            Case "sectionselectorslot" : If ValidLine_SectionSelectionSlot(Ls) Then SectionSelectorSlot = StringToInt32(Ls(1))
          End Select
        Case 3
          Select Case Ls(0)
            Case "stepsperunit", "stepsperdegree", "stepspermm"
              If IsNumeric(Ls(1)) And IsNumeric(Ls(2)) Then
                Dim Motor As Integer = StringToInt32(Ls(1))
                ' Motor 0 to 253 sets one entry, 254 fills all of them, and any other number is
                ' ignored; for example "stepsperunit 254 200" puts 200 into 254 send and 254
                ' receive entries.
                If Motor >= 0 And Motor < 254 Then
                  StepsPerUnits_Send(Motor) = CSng(Val(Ls(2)))
                  StepsPerUnits_Receive(Motor) = StepsPerUnits_Send(Motor)
                ElseIf Motor = 254 Then
                  For i As Integer = 0 To 253
                    StepsPerUnits_Send(i) = CSng(Val(Ls(2)))
                    StepsPerUnits_Receive(i) = StepsPerUnits_Send(i)
                  Next i
                End If
              End If
            Case "milliampereperunit"
              If IsNumeric(Ls(1)) And IsNumeric(Ls(2)) Then
                Dim Motor As Integer = StringToInt32(Ls(1))
                If Motor >= 0 And Motor < 254 Then
                  CurrentMultipliers(Motor) = CSng(Val(Ls(2)))
                ElseIf Motor = 254 Then
                  For i As Integer = 0 To 253
                    CurrentMultipliers(i) = CSng(Val(Ls(2)))
                  Next i
                End If
              End If
          End Select
        Case 4
          Select Case Ls(0)
            ' The four-token form sets send and receive factors separately; "stepspermm 3 80 40"
            ' gives motor 3 a send factor of 80 and a receive factor of 40.
            Case "stepsperunit", "stepsperdegree", "stepspermm"
              If IsNumeric(Ls(1)) And IsNumeric(Ls(2)) And IsNumeric(Ls(3)) Then
                Dim Motor As Integer = StringToInt32(Ls(1))
                If Motor >= 0 And Motor < 254 Then
                  StepsPerUnits_Send(Motor) = CSng(Val(Ls(2)))
                  StepsPerUnits_Receive(Motor) = CSng(Val(Ls(3)))
                ElseIf Motor = 254 Then
                  For i As Integer = 0 To 253
                    StepsPerUnits_Send(i) = CSng(Val(Ls(2)))
                    StepsPerUnits_Receive(i) = CSng(Val(Ls(3)))
                  Next i
                End If
              End If
            Case "fps" : If ValidLine_FpsToSlot(Ls) Then SlotForFPS = DecodeSlot(Ls(3))
            Case "commands" : If ValidLine_CommandsFromSlot(Ls) Then SlotForExternalCommands = DecodeSlot(Ls(3))
          End Select
      End Select
    Next

    ' ----------------- read list of commands
    ' A sync range left by the previous build must not reject this build's S lines.
    SyncLineEncountered()
    TransferData_List.Clear()
    TransferDataAccumulator.Clear()
    For Each st In la
      Dim s As String = ReplaceMultipleSpacesAndTabAndTrim(st).ToLower
      Form1.RTB.RemoveComments(s)
      Dim Lt() As String = s.Split(" "c)

      ' ActualSection starts at 0 on every build, so lines before any section header are always
      ' kept; with the slot reading 2, lines after "section 1" are skipped while those after
      ' "section 2" or "section 0" are kept.
      If SectionSelectorSlot > 0 Then
        If Lt.Length = 2 AndAlso Lt(0) = "section" Then ActualSection = CInt(Val(Lt(1)))
        If ActualSection <> ActualSectionSlotValue And ActualSection <> 0 Then Continue For
      End If

      ' The same leading word means a different transfer depending on word count; a six-word
      ' buffer or immediate line carries options in its last word, a five-word one does not.
      Select Case Lt.Length
        Case 1
          Select Case Lt(0)
            Case "end" : Exit For
          End Select
        Case 3
          Select Case Lt(0)
            Case "action" : If ValidLine_Action(Lt) Then TransferData_List.Add(New TransferData(TransferTypes.Action, 0, 0, 0, 0))
          End Select
          Select Case Lt(0)
            Case "sync" : If ValidLine_Sync(Lt) Then TransferData_List.Add(New TransferData(TransferTypes.Sync, 0, 0, 0, 0)) : SyncLineEncountered()
          End Select
        Case 4
          Select Case Lt(0)
            Case "slot" : If IsNumeric(Lt(1)) And Lt(2) = "to" And Lt(3) = "enable" Then SlotToEnable = DecodeSlot(Lt(1))
          End Select
        Case 5
          Select Case Lt(0)
            Case "dxp1"
              If ValidLine_SerialToBuffer(Lt) Then
                ' DecodeAddress leaves its result in AddressIndex and AddressBytes, which the
                ' constructor call reads right after it, so these two steps must stay in this
                ' order.
                DecodeAddress(Lt(2), 254) : TransferData_List.Add(New TransferData(TransferTypes.SerialToBuffer, 0, DecodeDevice(Lt(1)), AddressIndex, AddressBytes))
                LastBufferDevice = DecodeDevice(Lt(1))
              End If
            Case "buffer"
              If ValidLine_BufferToSlot(Lt) Then
                DecodeAddress(Lt(1), 4) : TransferData_List.Add(New TransferData(TransferTypes.BufferToSlot, DecodeSlot(Lt(4)), LastBufferDevice, AddressIndex, AddressBytes))
              End If
            Case Else
              ' Lines starting with a value are immediate writes; the five-word form takes the
              ' value through StringToInt32, the six-word form through StringToSingle.
              If ValidLine_ImmediateToSerial(Lt) Then
                DecodeAddress(Lt(4), 4) : TransferData_List.Add(New TransferData(TransferTypes.ImmediateToSerial, -1, DecodeDevice(Lt(3)), AddressIndex, AddressBytes, , StringToInt32(Lt(0))))
              End If
          End Select
        Case 6
          Select Case Lt(0)
            Case "slot"
              If ValidLine_SlotToSerial(Lt) Then
                DecodeAddress(Lt(5), 4) : TransferData_List.Add(New TransferData(TransferTypes.SlotToSerial, DecodeSlot(Lt(1)), DecodeDevice(Lt(4)), AddressIndex, AddressBytes))
              End If
            Case "dxp1"
              If ValidLine_SerialToSlot(Lt) Then
                DecodeAddress(Lt(2), 4) : TransferData_List.Add(New TransferData(TransferTypes.SerialToSlot, DecodeSlot(Lt(5)), DecodeDevice(Lt(1)), AddressIndex, AddressBytes))
              End If
            Case "buffer"
              If ValidLine_BufferToSlot(Lt) Then
                DecodeAddress(Lt(1), 4) : TransferData_List.Add(New TransferData(TransferTypes.BufferToSlot, DecodeSlot(Lt(4)), LastBufferDevice, AddressIndex, AddressBytes, Lt(5).ToUpper))
              End If
            Case Else
              If ValidLine_ImmediateToSerial(Lt) Then
                DecodeAddress(Lt(4), 4) : TransferData_List.Add(New TransferData(TransferTypes.ImmediateToSerial, -1, DecodeDevice(Lt(3)), AddressIndex, AddressBytes, Lt(5).ToUpper, StringToSingle(Lt(0))))
              End If
          End Select
        Case 7
          Select Case Lt(0)
            Case "slot"
              If ValidLine_SlotToSerial(Lt) Then
                DecodeAddress(Lt(5), 4) : TransferData_List.Add(New TransferData(TransferTypes.SlotToSerial, DecodeSlot(Lt(1)), DecodeDevice(Lt(4)), AddressIndex, AddressBytes, Lt(6).ToUpper))
              End If
            Case "dxp1"
              If ValidLine_SerialToSlot(Lt) Then
                DecodeAddress(Lt(2), 4) : TransferData_List.Add(New TransferData(TransferTypes.SerialToSlot, DecodeSlot(Lt(5)), DecodeDevice(Lt(1)), AddressIndex, AddressBytes, Lt(6).ToUpper))
              End If
          End Select
      End Select
    Next
  End Sub

  ''' <summary>
  ''' The new slot value is stored before rebuilding so the rebuild filters by it; the rebuild also
  ''' recreates every operation, so immediate writes run again and change detection starts over.
  ''' </summary>
  Friend Sub UpdateSectionSelector()
    ' Change Transfer-List when the section changes
    If SectionSelectorSlot > 0 Then
      Dim NewSection As Integer = CInt(ReadSlot(SectionSelectorSlot))
      If NewSection <> ActualSectionSlotValue Then
        ActualSectionSlotValue = NewSection
        RTB_Lines = Form1.RTB.Lines
        ReinitTransferLists(RTB_Lines)
      End If
    End If
  End Sub

#End Region

#Region " Registers transfer, statistics, FastTimer on separate Thread "

  Private FastTimerThread As Threading.Thread
  Friend StopThreadFlag As Boolean
  Private ExchangedFrames As Integer


  ''' <summary>
  ''' One pass over the list counts as one exchanged frame. It stops early when StopThreadFlag is
  ''' set or the port is closed, and any exception ends the pass silently without counting the
  ''' frame.
  ''' </summary>
  Friend Sub ReadWriteRegisters()
    Try

      For Each op In TransferData_List
        If StopThreadFlag Or Not COM_IsOpened() Then Exit For

        Select Case op.TransferType

          Case TransferTypes.SlotToSerial
            ' With option A the value is sent on every pass; otherwise only when it has moved by
            ' more than 0.0001 since the last send.
            If op.Options.Contains("A") Then
              MOTORS_SlotToSerial(op)
            Else
              Dim v As Single = ReadSlot_NoNan(op.Slot)
              ' Old value 10.0 and new 10.00005 differ by 0.00005, so nothing is sent; 10.001
              ' would be sent and stored.
              If Math.Abs(v - op.OldValue) > 0.0001 Then
                op.OldValue = v
                MOTORS_SlotToSerial(op)
              End If
            End If

          Case TransferTypes.Action : MOTORS_ActionCommand()
          Case TransferTypes.Sync : MOTORS_SyncCommand()

          Case TransferTypes.ImmediateToSerial
            If Not op.Executed Then
              MOTORS_ImmediateToSerial(op)
              op.Executed = True
            End If

          Case TransferTypes.SerialToSlot : MOTORS_SerialToSlot(op)
          Case TransferTypes.SerialToBuffer : MOTORS_SerialToBuffer(op)
          Case TransferTypes.BufferToSlot : MOTORS_BufferToSlot(op)

        End Select
      Next
      ' An extra millisecond of sleep when nothing came back keeps the loop from spinning while
      ' the link is quiet.
      If MOTORS.ReceivedPackets = 0 Then Threading.Thread.Sleep(1)

      ExchangedFrames += 1

    Catch
    End Try
  End Sub

  Friend Stat_Working As Double
  Friend Stat_FPS As Double

  ''' <summary>
  ''' Stat_Working steps by one per call and stays within 0 to 15. FPS is frames times 1000 over
  ''' elapsed milliseconds, so 50 frames in 500 ms gives 100, which is blended into Stat_FPS; with
  ''' no received packets the frame count is zeroed, so the blended figure is pulled toward 0.
  ''' </summary>
  Friend Sub Statistics_Update()

    If MOTORS.SentPackets = 0 Then
      Stat_Working -= 1 : If Stat_Working < 0 Then Stat_Working = 0
    Else
      Stat_Working += 1 : If Stat_Working > 15 Then Stat_Working = 15
    End If

    ' Static keeps the stopwatch between calls; on the first call it is not running, so it is
    ' started and no rate is computed.
    Static t As New System.Diagnostics.Stopwatch

    Dim Ticks As Double = t.Elapsed.TotalMilliseconds
    ' Returning when no time has passed avoids dividing by zero and keeps the counters for the
    ' next call.
    If t.IsRunning And Ticks = 0 Then Return
    t.Reset()
    t.Start()

    If Ticks > 0 Then
      If MOTORS.ReceivedPackets = 0 Then ExchangedFrames = 0
      SmoothValue_Pow_Adaptive(Stat_FPS, ExchangedFrames * 1000 / Ticks, 0.7)
    End If
    MOTORS.SentPackets = 0
    MOTORS.ReceivedPackets = 0
    ExchangedFrames = 0
  End Sub

  ''' <summary>
  ''' Stopping any earlier worker first ensures only one thread walks the transfer list, and the
  ''' flag is cleared before Start so the new loop does not exit at once.
  ''' </summary>
  Friend Sub FastTimer_Start()
    FastTimer_Stop()
    SchedulerMaxPrecision()
    FastTimerThread = New Threading.Thread(AddressOf FastThread_Execute)
    FastTimerThread.IsBackground = True
    FastTimerThread.Priority = Threading.ThreadPriority.AboveNormal
    StopThreadFlag = False
    FastTimerThread.Start()
  End Sub

  ''' <summary>
  ''' Shutdown order: end any pending receive wait, raise the stop flag, join briefly, poll up to
  ''' 500 times at 10 ms, and only then abort.
  ''' </summary>
  Friend Sub FastTimer_Stop()
    If FastTimerThread Is Nothing Then Return
    If FastTimerThread.IsAlive Then
      COM_WaitDataReceived_Stop()
      StopThreadFlag = True
      FastTimerThread.Join(10)
      Try
        ' DoEvents keeps the UI message loop running while waiting up to about 5 s for the worker
        ' to finish.
        Dim Waited As Integer = 0
        While FastTimerThread.IsAlive And Waited < 500
          Waited += 1
          Threading.Thread.Sleep(10)
          Application.DoEvents()
        End While
        If FastTimerThread.IsAlive Then
          MessageBox.Show("ExecutionThread not closed correctly.", "Message from DalleVo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          FastTimerThread.Abort()
        End If
      Catch
        Try : FastTimerThread.Abort() : Catch : End Try
      End Try
    End If
    FastTimerThread = Nothing
    SchedulerDefaultPrecision()
  End Sub


  ''' <summary>
  ''' The stop flag is checked at the bottom, so at least one iteration runs after each start.
  ''' </summary>
  Private Sub FastThread_Execute()
    Do
      If SlotForExternalCommands > 0 Then DecodeSlotTextCommands_FromFastThread()
      If FastTimer_Calls_MotorID_Reply Then
        Test_MotorID_Reply()
        Threading.Thread.Sleep(1)
      Else
        ReadWriteRegisters()
        Threading.Thread.Sleep(LoopTimeMillisec)
      End If
    Loop Until StopThreadFlag
  End Sub

  ''' <summary>
  ''' For "calibrate motor N to V" the offset becomes V minus the current position: position 30 and
  ''' target 90 store 60. Only motors 1 to 255 are changed, yet the command is still cleared.
  ''' Commands the form handles are left in the slot for it.
  ''' </summary>
  Private Sub DecodeSlotTextCommands_FromFastThread()
    Dim s As String = ReadString(SlotForExternalCommands)
    s = ReplaceMultipleSpacesAndTabAndTrim(s)
    If s = "" Then Return
    Dim Ls() As String = s.ToLower.Split(" "c)
    Select Case Ls(0)
      Case "calibrate"
        If Ls.Length = 5 AndAlso Ls(1) = "motor" AndAlso Ls(3) = "to" Then
          Dim Motor As Integer = StringToInt32(Ls(2))
          Dim Value As Single = StringToSingle(Ls(4))
          If Motor > 0 And Motor < 256 Then Calibrations(Motor) = Value - Positions(Motor)
          ResetTextCommand()
        Else
          ErrorMessage(s) : ResetTextCommand()
        End If
      Case "resetallcalibrationvalues"
        MOTORS_ResetAllCalibrationValues()
        ResetTextCommand()
      Case "resetallmultiturnvalues"
        MOTORS_ResetAllMultiturnValues()
        ResetTextCommand()
      Case "enableconnection", "disableconnection", "showwindow"
      Case Else
        ErrorMessage(s) : ResetTextCommand()
    End Select
  End Sub
  ''' <summary>
  ''' Clearing the slot marks the command as consumed, so neither handler acts on it again.
  ''' </summary>
  Private Sub ResetTextCommand()
    WriteString(SlotForExternalCommands, "")
  End Sub
  ''' <summary>
  ''' MessageBox.Show blocks the calling thread, so when this is called from the worker, transfers
  ''' pause until the box is closed.
  ''' </summary>
  Private Sub ErrorMessage(ByVal cmd As String)
    Console.Beep(800, 100)
    Console.Beep(400, 100)
    MessageBox.Show("Unrecognized command" & vbCrLf & vbCrLf & cmd, "Message from DalleVo", MessageBoxButtons.OK, MessageBoxIcon.Error)
  End Sub

  ''' <summary>
  ''' Counterpart run from the form: it acts on connection and window commands and leaves
  ''' calibration and reset commands for the worker thread.
  ''' </summary>
  Friend Sub DecodeSlotTextCommands_FromForm1()
    Dim s As String = ReadString(SlotForExternalCommands)
    s = ReplaceMultipleSpacesAndTabAndTrim(s)
    If s = "" Then Return
    Dim Ls() As String = s.ToLower.Split(" "c)
    Select Case Ls(0)
      Case "calibrate", "resetallcalibrationvalues", "resetallmultiturnvalues"
      Case "enableconnection"
        ConnectionEnabled = True : Form1.UpdateConnectionState() : ResetTextCommand()
      Case "disableconnection"
        ConnectionEnabled = False : Form1.UpdateConnectionState() : ResetTextCommand()
      Case "showwindow"
        Form1.WindowState = FormWindowState.Normal : ResetTextCommand()
      Case Else
        ErrorMessage(s) : ResetTextCommand()
    End Select
  End Sub

#End Region

End Module
