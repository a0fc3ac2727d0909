' Reads and writes device registers over the serial port using packets framed as two FF bytes, an
' ID, a length, an instruction, parameters and a one's-complement checksum, all built in
' WriteAndRead. Transfers move values between memory slots and registers, either directly or
' through the module Buffer, which mirrors the register map. On the way out, values pass through
' CodifyValue_WithOptions; on the way in they pass through DecodeValue_WithOptions, which undoes
' it. Writes flagged "S" are queued and later sent together by MOTORS_SyncCommand. Setup routines
' stop the fast timer, broadcast to ID &HFE and start the timer again.
Option Strict On

Module MOTORS
  '**************************************************************************************
  '** (((((((((((((((((((((((((((( PRIBEVEL MODULE "MOTORS" ))))))))))))))))))))))))))))
  '**
  '** This module defines routines to access dallevo using
  '** the XL-330, or other protocols.
  '**
  '**************************************************************************************

  Private Buffer(256) As Byte
  ''' <summary>
  ''' Rates whose position in this array is the value written to the baud rate register; when it is
  ''' empty, BroadcastBaudrate sends nothing and the combo box falls back to a fixed list.
  ''' </summary>
  Friend BaudRates() As Int32 = {}
  Friend BaudRateRegisterIndex As Integer = -1  ' Usually 19 or -1

  ''' <summary>
  ''' Counts packets written and replies whose checksum matched; exceptions inside WriteAndRead
  ''' count toward neither.
  ''' </summary>
  Friend SentPackets As Integer
  Friend ReceivedPackets As Integer
  '------------------------------------------------------------------ MOTORS_SlotToSerial
  Friend Sub MOTORS_SlotToSerial(Tdata As TransferFunctions.TransferData)
    ' "S" entries are only queued here; no bytes go out until MOTORS_SyncCommand runs.
    If Tdata.Options.Contains("S") Then
      AccumulateCommand(Tdata)
      Exit Sub
    Else
      Dim value As Single, value_32 As Int32
      With Tdata
        value = Pribevel.Slots.ReadSlot_NoNan(.Slot)
        value = CodifyValue_WithOptions(value, Tdata)
        value_32 = Module_Utils.SingleToInt32(value)

        ' params has NumBytes + 1 entries: the register address at 0, then the value low byte
        ' first.
        Dim params(.NumBytes) As Byte
        params(0) = .Address
        IntegerToParamsArray(value_32, .NumBytes, params, 0, .Address)

        Dim response(5) As Byte
        ' The "W" option sends instruction 4 instead of 3; the rest of the packet is the same.
        If .Options.Contains("W") Then
          WriteAndRead(.Device, &H4, params, response, False)
        Else
          WriteAndRead(.Device, &H3, params, response, False)
        End If

      End With
    End If
  End Sub

  '------------------------------------------------------------------ MOTORS_ActionCommand
  Friend Sub MOTORS_ActionCommand()
    ' Declares an empty array, so the packet has no parameters and its length byte is 2.
    Dim params(-1) As Byte
    WriteAndRead(&HFE, &H5, params, Nothing, False)
  End Sub
  '------------------------------------------------------------------ MOTORS_AccumulateCommand
  Private Sub AccumulateCommand(Tdata As TransferFunctions.TransferData)
    TransferFunctions.TransferDataAccumulator.Add(Tdata)
  End Sub
  '------------------------------------------------------------------ MOTORS_SyncCommand
  Friend Sub MOTORS_SyncCommand()
    If TransferFunctions.TransferDataAccumulator.Count < 1 Then Exit Sub
    Dim ADDR As Byte = TransferFunctions.TransferDataAccumulator(0).Address
    Dim c As Byte = TransferFunctions.TransferDataAccumulator(0).NumBytes
    For Each T As TransferFunctions.TransferData In TransferFunctions.TransferDataAccumulator
      ' A sync write carries one address and one size for all devices. If any entry differs,
      ' nothing is sent and the queue is dropped, so later syncs start from an empty queue.
      If ADDR <> T.Address Or c <> T.NumBytes Then TransferFunctions.TransferDataAccumulator.Clear() : Exit Sub
    Next
    Dim Ptr As Int32 = 0
    ' Size is 2 + Count * (c + 1); three queued entries of 2 bytes give 2 + 3 * 3 = 11 bytes:
    ' address, size, then an ID and c data bytes per entry.
    Dim d() As Byte = New Byte(1 + 1 + TransferFunctions.TransferDataAccumulator.Count * (c + 1) - 1) {}
    d(0) = ADDR
    d(1) = c
    Ptr = 2
    For Each T As TransferFunctions.TransferData In TransferFunctions.TransferDataAccumulator
      With T
        d(Ptr) = .Device
        ' Unlike MOTORS_SlotToSerial, slot values go out with no calibration, scaling or mirror
        ' applied.
        Dim Value As Int32 = Module_Utils.SingleToInt32(Pribevel.Slots.ReadSlot_NoNan(.Slot))
        IntegerToParamsArray(Value, .NumBytes, d, Ptr, ADDR)
        ' Moves to the next entry's ID byte, because IntegerToParamsArray writes after Ptr,
        ' leaving d(Ptr) for the device ID.
        Ptr += c + 1
      End With
    Next
    WriteAndRead(&HFE, &H83, d, Nothing, False)
    ' When the entries match, cleared only after the packet has been written.
    TransferFunctions.TransferDataAccumulator.Clear()
  End Sub

  '------------------------------------------------------------------ MOTORS_ImmediateToSerial
  Friend Sub MOTORS_ImmediateToSerial(Tdata As TransferFunctions.TransferData)
    With Tdata
      ' Same packet as MOTORS_SlotToSerial, but the value comes from ImmediateValue instead of a
      ' slot and the "W" option is not honoured.
      Dim params(.NumBytes) As Byte
      params(0) = .Address
      Dim Value As Single = CodifyValue_WithOptions(.ImmediateValue, Tdata)
      IntegerToParamsArray(Module_Utils.SingleToInt32(Value), .NumBytes, params, 0, .Address)
      Dim response(5) As Byte
      WriteAndRead(.Device, &H3, params, response, False)
    End With
  End Sub
  '------------------------------------------------------------------ MOTORS_Set_ID
  Friend Sub MOTORS_SetDeviceIdentifier(ID_Enable As Int32, ID_Address As Int32, ID_Value As Int32)
    ' The timer stays stopped for the whole sequence, so no timed transfer is written to the port
    ' between these packets.
    FastTimer_Stop()
    MOTORS_BroadcastSingleByte(ID_Enable, 00) ' disable
    ' A broadcast sets this ID on every device that hears it, which is why the error text asks for
    ' a single connected device.
    MOTORS_BroadcastSingleByte(ID_Address, ID_Value) ' send ID
    MOTORS_BroadcastSingleByte(ID_Enable, 01) ' enable (Verify)
    Threading.Thread.Sleep(250)
    ' The read-back goes to the new ID. If the port is closed, the response array stays zeroed and
    ' 0 is returned, so the check fails unless ID_Value is 0.
    If MOTORS_ReadSingleByte(ID_Value, ID_Address) <> ID_Value Then
      MessageBox.Show(
      "ERROR - The device is not working" & vbCrLf & vbCrLf &
      " - Test the COM port and the BaudRate" & vbCrLf &
      " - Test the power supply and cables" & vbCrLf &
      " - Ensure a single device connected" & vbCrLf &
      " - Reprogram the device firmware" & vbCrLf &
      " - Reinstall the CH340 driver" & vbCrLf &
      " - Replace USB cable and connection module",
      "Message from DalleVo",
      MessageBoxButtons.OK, MessageBoxIcon.Error
      )

    Else
      Beep()
    End If
    FastTimer_Start()
  End Sub
  '------------------------------------------------------------------ MOTORS_Write_SerialNumber
  Friend Sub MOTORS_WriteSerialNumber(SerialNumber As Int32, password As String)
    FastTimer_Stop()
    Dim ADDR As Byte = 180
    Const C As Byte = 4
    ' 17 bytes: start register 180, a 4-byte serial number in entries 1 to 4, then 12 password
    ' bytes in entries 5 to 16, all sent in one broadcast write.
    Dim params(0 + C + 12) As Byte
    params(0) = ADDR
    IntegerToParamsArray(SerialNumber, C, params, 0, 0) ' ID = serial number
    ' The password must be at most 12 characters, or this throws; a code above 255 keeps its low
    ' byte (integer checks are off for the whole project). Shorter
    ' passwords leave trailing zeros.
    For i = 0 To password.Length - 1 : params(5 + i) = CByte(AscW(password(i))) : Next
    WriteAndRead(&HFE, &H3, params, Nothing, False)
    FastTimer_Start()
  End Sub

  '------------------------------------------------------------------ MOTORS_Reset_Micro
  Friend Sub MOTORS_ResetMicro()
    FastTimer_Stop()
    ' Broadcast, so every listening device gets the value and nothing is read back.
    MOTORS_BroadcastSingleByte(&H97, 253)
    Threading.Thread.Sleep(50)
    FastTimer_Start()
  End Sub
  '------------------------------------------------------------------ MOTORS_Write_Protect_OFF
  Friend Sub MOTORS_WriteProtectOFF()
    FastTimer_Stop()
    MOTORS_BroadcastSingleByte(&H96, 0) ' unprotect
    Threading.Thread.Sleep(50)
    FastTimer_Start()
  End Sub
  '------------------------------------------------------------------ MOTORS_Write_Protect_ON
  Friend Sub MOTORS_WriteProtectON()
    FastTimer_Stop()
    MOTORS_BroadcastSingleByte(&H96, 1) ' protect
    Threading.Thread.Sleep(50)
    FastTimer_Start()
  End Sub
  '------------------------------------------------------------------ MOTORS_Broadcast_SingleByte
  Friend Sub MOTORS_BroadcastSingleByte(address As Int32, value As Int32)
    ' Only the low byte of value is sent: 300 sends 44. Address keeps its low byte too.
    Dim params(0 + 1) As Byte
    ' CByte on a value above 255 keeps only the low byte, for example 300 becomes 44.
    params(0) = CByte(address)
    IntegerToParamsArray(value, 1, params, 0, CByte(address))
    WriteAndRead(&HFE, &H3, params, Nothing, False)
  End Sub
  '------------------------------------------------------------------ MOTORS_read_SingleByte
  Friend Function MOTORS_ReadSingleByte(device As Int32, address As Int32) As Byte
    Dim params(0 + 1) As Byte
    params(0) = CByte(address)
    ' Read request for one byte starting at the given register.
    params(1) = &H1

    ' Seven bytes: two header bytes, ID, length, one status byte, the data byte at index 5, and
    ' the checksum.
    Dim response(4 + 2) As Byte
    WriteAndRead(CByte(device), &H2, params, response, True)

    Return response(5)
  End Function
  '------------------------------------------------------------------ Test_MotorID_Reply
  ''' <summary>
  ''' Motor and register set by Form_Options. The fast thread runs this and touches no form, so
  ''' the window shows TestMotorID_LastReply (0 when nothing answered).
  ''' </summary>
  Friend TestMotorID As Int32 = 1
  Friend TestMotorID_Register As Int32 = 3
  Friend TestMotorID_LastReply As Int32 = 0
  Friend Sub Test_MotorID_Reply()
    ' With no reply, the value stored here comes from the zeroed response array.
    TestMotorID_LastReply = MOTORS_ReadSingleByte(TestMotorID, TestMotorID_Register)
  End Sub
  '------------------------------------------------------------------ MOTORS_IntegerToParamsArray
  Private Sub IntegerToParamsArray(value As Int32, NumBytes As Int32, ByRef params() As Byte, index As Int32, address As Byte)
    ' Writes the low NumBytes bytes of value from params(index + 1) on, in BitConverter's machine
    ' order (low byte first on little-endian hosts); 300 with NumBytes 2 gives 44 then 1. Any
    ' other NumBytes leaves params unchanged.
    Select Case NumBytes
      Case 1
        Dim buf As Byte() = BitConverter.GetBytes(value)
        params(index + 1) = buf(0)
      Case 2
        Dim buf As Byte() = BitConverter.GetBytes(value)
        params(index + 1) = buf(0)
        params(index + 2) = buf(1)
      Case 3
        Dim buf As Byte() = BitConverter.GetBytes(value)
        params(index + 1) = buf(0)
        params(index + 2) = buf(1)
        params(index + 3) = buf(2)
      Case 4
        Dim buf As Byte() = BitConverter.GetBytes(value)
        params(index + 1) = buf(0)
        params(index + 2) = buf(1)
        params(index + 3) = buf(2)
        params(index + 4) = buf(3)
    End Select
  End Sub
  '------------------------------------------------------------------ MOTORS_Serial_to_MemorySlots
  Friend Sub MOTORS_SerialToSlot(Tdata As TransferFunctions.TransferData)
    With Tdata
      Dim params(0 + 1) As Byte
      params(0) = .Address
      params(1) = .NumBytes
      ' The reply is six framing and status bytes plus NumBytes data bytes, with the data starting
      ' at index 5.
      Dim response(4 + 1 + .NumBytes) As Byte
      WriteAndRead(.Device, &H2, params, response, True)
      Dim Value As Single = BufferToSingle(response, 5, .NumBytes)
      Value = DecodeValue_WithOptions(Value, Tdata)
      Pribevel.Slots.WriteSlot(.Slot, Value)
    End With
  End Sub
  '------------------------------------------------------------------ MOTORS_Serial_to_Buffer
  Friend Sub MOTORS_SerialToBuffer(Tdata As TransferFunctions.TransferData)
    With Tdata
      Dim params(0 + 1) As Byte
      params(0) = .Address
      params(1) = .NumBytes
      Dim response(4 + 1 + .NumBytes) As Byte
      ' Data is stored at the register's own address in Buffer, so a later MOTORS_BufferToSlot can
      ' decode it with the same Address and NumBytes.
      WriteAndRead(.Device, &H2, params, response, True)
      For i = 0 To .NumBytes - 1
        ' Address + NumBytes - 1 must stay within Buffer's 257 entries, 0 to 256.
        Buffer(.Address + i) = response(5 + i)
      Next
    End With
  End Sub
  '------------------------------------------------------------------ MOTORS_Buffer_to_MemorySlots
  Friend Sub MOTORS_BufferToSlot(Tdata As TransferFunctions.TransferData)
    With Tdata
      ' Only decodes what MOTORS_SerialToBuffer last stored; nothing is sent on the port.
      Dim value As Single = BufferToSingle(Buffer, .Address, .NumBytes)
      value = DecodeValue_WithOptions(value, Tdata)
      Pribevel.Slots.WriteSlot(.Slot, value)
    End With

  End Sub
  '------------------------------------------------------------------ CODIFY_VALUE_WITH_OPTIONS
  Private Function CodifyValue_WithOptions(ByVal Value As Single, Tdata As TransferFunctions.TransferData) As Single
    With Tdata
      '-- Offset and scale
      If .Options.Contains("C") Then
        Value -= TransferFunctions.Calibrations(.Device)
        TransferFunctions.Destinations(.Device) = Value
        Dim k As Single = TransferFunctions.StepsPerUnits_Send(.Device)
        If k <> 0 Then Value *= k
      End If
      '-- Mirror
      If .Options.Contains("M") Then Value = -Value
    End With
    Return Value
  End Function
  '------------------------------------------------------------------ DECODE_VALUE_WITH_OPTIONS
  Private Function DecodeValue_WithOptions(ByVal Value As Single, Tdata As TransferFunctions.TransferData) As Single
    With Tdata
      '-- trim signal
      If .Options.Contains("F00") AndAlso Value < 0 Then Value = -32768 - Value
      '-- 10 bit sign
      If .Options.Contains("F01") Then
        If Value < 0 Then Value = -32768 - Value
        ' After the sign fold, bit 10 is also a sign: 1030 becomes 1024 - 1030 = -6.
        If Value >= 1024 Then Value = 1024 - Value
      End If
      '-- convert to current
      If .Options.Contains("F02") Then
        If Value < 0 Then Value = -32768 - Value
        ' Negative currents are clamped to 0 before the multiplier; a zero multiplier leaves the
        ' raw value.
        If Value < 0 Then Value = 0
        Dim k As Single = TransferFunctions.CurrentMultipliers(.Device)
        If k <> 0 Then Value *= k
      End If
      '-- unroll and angle
      If .Options.Contains("F12") Then
        ' Single.MinValue marks "no previous reading", so the first reading after a reset is never
        ' taken as a wrap.
        If TransferFunctions.MultiTurn_OldValue(.Device) <> Single.MinValue Then
          ' A jump from above 3072 to below 1024 is taken as a forward wrap and adds 4096 (4 <<
          ' 10); for example, old 4000, new 100 gives 100 + 4096 = 4196.
          If TransferFunctions.MultiTurn_OldValue(.Device) > 3072 And Value < 1024 Then TransferFunctions.MultiTurn_Accumulator(.Device) += (4 << 10)
          If TransferFunctions.MultiTurn_OldValue(.Device) < 1024 And Value > 3072 Then TransferFunctions.MultiTurn_Accumulator(.Device) -= (4 << 10)
        End If
        ' The raw reading is kept, not the unrolled one, so the next wrap test compares raw
        ' values.
        TransferFunctions.MultiTurn_OldValue(.Device) = Value
        Value += TransferFunctions.MultiTurn_Accumulator(.Device)
      End If
      '-- Mirror
      If .Options.Contains("M") Then Value = -Value
      '-- Offset and scale
      If .Options.Contains("C") Then
        Dim k As Single = TransferFunctions.StepsPerUnits_Receive(.Device)
        If k <> 0 Then Value /= k
        TransferFunctions.Positions(.Device) = Value
        Value += TransferFunctions.Calibrations(.Device)
      End If

    End With
    Return Value
  End Function

  '------------------------------------------------------------------ MOTORS_Reset_MultiTurn_Values
  Friend Sub MOTORS_ResetAllMultiturnValues()
    For i = 0 To TransferFunctions.MultiTurn_OldValue.Length - 1
      ' Restores the sentinel checked in DecodeValue_WithOptions, so unrolling restarts without a
      ' false wrap.
      TransferFunctions.MultiTurn_OldValue(i) = Single.MinValue
      TransferFunctions.MultiTurn_Accumulator(i) = 0
    Next
  End Sub
  '------------------------------------------------------------------ MOTORS_Reset_Calibration_Values
  Friend Sub MOTORS_ResetAllCalibrationValues()
    For i = 0 To TransferFunctions.Calibrations.Length - 1
      TransferFunctions.Calibrations(i) = 0
    Next
  End Sub
  '------------------------------------------------------------------ MOTORS_BufferToSingle
  Private Function BufferToSingle(buf() As Byte, Address As Int32, NumBytes As Int32) As Single
    Select Case NumBytes
      Case 1
        ' One byte is unsigned (0 to 255), while two and four bytes are read as signed, so FF FF
        ' gives -1.
        Return CSng(buf(Address))
      Case 2
        Return CSng(BitConverter.ToInt16(buf, Address))
      Case 3
        Return 0
      Case 4
        Return CSng(BitConverter.ToInt32(buf, Address))
      Case Else
        Return 0
    End Select
  End Function
  '------------------------------------------------------------------ MOTORS_Broadcast_Baudrate
  Friend Sub BroadcastBaudrate(PortName As String, baudrate As Int32, ID_Enable As Int32)
    Dim NewIndex As Int32 = Array.IndexOf(BaudRates, baudrate)
    ' The index must fit one register byte.
    If NewIndex < 0 Or NewIndex > 255 Then Exit Sub

    ' The default of -1 means no baud rate register is known, and nothing is sent.
    If (BaudRateRegisterIndex < 0 Or BaudRateRegisterIndex > 255) Then Exit Sub
    SetBaudrateComboItems()
    Form1.cmb_ComSpeed.Text = baudrate.ToString
    '' Send baudrate to all baudrate
    For i = 0 To BaudRates.Length - 1
      If i = NewIndex Then Continue For
      COM_Open(PortName, BaudRates(i))
      If COM_IsOpened() Then
        MOTORS_BroadcastSingleByte(ID_Enable, 00) ' disable
        MOTORS_BroadcastSingleByte(BaudRateRegisterIndex, NewIndex)
        MOTORS_BroadcastSingleByte(ID_Enable, 01) ' Enable
      End If
    Next
  End Sub
  Friend Sub SetBaudrateComboItems()
    With Form1.cmb_ComSpeed
      ' Events are held off while the list is refilled, then set back to their previous state
      ' rather than to True.
      Dim tmp As Boolean = EventsAreEnabled : EventsAreEnabled = False
      .Items.Clear()

      If BaudRates.Length > 0 Then
        For i = 0 To BaudRates.Length - 1
          .Items.Add(BaudRates(i).ToString)
        Next
      Else
        Dim BaudRateStrings() As Object = {"1000000", "500000", "256000", "250000", "128000", "115200", "74880", "57600", "56000", "38400", "28800", "19200", "14400", "9600", "4800", "2400", "1200", "600"}
        .Items.AddRange(BaudRateStrings)
      End If
      EventsAreEnabled = tmp
    End With
  End Sub
  '------------------------------------------------------------------ MOTORS_Write_and_Read
  Private Sub WriteAndRead(PacketID As Byte, Instruction As Byte, params() As Byte, response() As Byte, ResponseRequired As Boolean)
    ' With the port closed, nothing is sent and any response array keeps its previous contents.
    If COM_IsOpened() = False Then Exit Sub

    ' Clearing both buffers keeps stale bytes from being read as this packet's reply.
    COM_DiscardOutBuffer()
    COM_DiscardInBuffer()

    ' Six bytes plus the parameters: two header bytes, ID, length, instruction, parameters and
    ' checksum.
    Dim toWrite() As Byte = New Byte(0 + 5 + params.Length) {}

    ' Header = &HFF &HFF
    toWrite(0) = &HFF
    toWrite(1) = &HFF
    ' ID = PacketID = 0 Genral call, 254 for broadcast
    toWrite(2) = PacketID
    ' Length = Instruction plus checksum = number of params + 2
    toWrite(3) = CByte(params.Length + 2)
    ' Instruction
    toWrite(4) = Instruction
    ' Params
    For i = 0 To (params.Length - 1)
      toWrite(5 + i) = params(i)
    Next
    ' Checksum
    toWrite(toWrite.Length - 1) = Checksum(toWrite)

    Try
      ' write buffer to port
      COM_Write(toWrite, 0, toWrite.Length)
      SentPackets += 1

      ' get response (no response for broadcast)
      If PacketID <> &HFE Then
        ' Either the caller requires a reply, or return packets are enabled globally.
        If ResponseRequired Or DisableReturnPackets = False Then
          GetResponse(response)
          If TestPacketChecksum(response) Then ReceivedPackets += 1
        End If
      End If

    Catch
    End Try

  End Sub
  '------------------------------------------------------------------ MOTORS_Get_Response
  Private Sub GetResponse(ByRef response() As Byte)
    ' Wait for Response
    COM_WaitDataReceived(response.Length)
    ' Reads exactly the caller's array length, so every response array must be sized to the full
    ' expected reply.
    COM_Read(response, 0, response.Length)

  End Sub
  '------------------------------------------------------------------ MOTORS_TestPacketChecksum
  Private Function TestPacketChecksum(packet() As Byte) As Boolean
    If packet(packet.Length - 1) = Checksum(packet) Then
      Return True
    Else
      Return False
    End If
  End Function
  '------------------------------------------------------------------ MOTORS_Checksum
  Private Function Checksum(packet() As Byte) As Byte
    ' Sums from the ID through the byte before the checksum. Example: ID 1, length 4, instruction
    ' 3, parameters 30 and 5 sum to 43, and Not 43 gives 212.
    Dim sum As Int32
    For i = 2 To packet.Length - 2
      sum += packet(i)
    Next

    sum = sum And &HFF
    ' ones complement used
    Return Not CByte(sum)

  End Function

End Module
