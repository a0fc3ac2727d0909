''' <summary>Slot and motor transfers and the rules of the register exchange, through the port to the test's motor.</summary>
Public Class TransferTests

    ' A moved slot is written; W sends a reg write; S only queues it for a sync write.
    <Fact>
    Public Sub SlotToSerial_WritesRegWritesAndQueues()
        Connect({"slot 1 to dxp1 2 30-2", "slot 2 to dxp1 3 30-2 W", "slot 3 to dxp1 4 8-1 S"})
        ' 1000 is &H3E8 and goes out low byte first as E8 03. -2 becomes FE FF in 16-bit two's
        ' complement. In each expected packet, the second value is 3 for a plain write and 4 for
        ' the W entry's reg write.
        WriteSlot(1, 1000) : WriteSlot(2, -2) : WriteSlot(3, 7)
        MOTORS.ReceivedPackets = 0
        Dim m = Motor(2)
        ReadWriteRegisters()
        Assert.Equal({Pk(2, 3, 30, &HE8, 3), Pk(3, 4, 30, &HFE, &HFF)}, m.Result)
        Assert.Equal(2, MOTORS.ReceivedPackets)
        ' The S entry for slot 3 sends nothing; it leaves one item queued for a later sync.
        Assert.Equal(1, TransferDataAccumulator.Count)
        Assert.True(Quiet())
    End Sub

    <Fact>
    Public Sub SlotToSerial_SmallChangeSendsNothingButAAlwaysSends()
        Connect({"slot 1 to dxp1 2 30-2", "slot 2 to dxp1 3 30-2 A"})
        WriteSlot(1, 5) : WriteSlot(2, 6)
        Dim m = Motor(2)
        ReadWriteRegisters()
        m.Wait()
        ' A move from 5 to 5.00005 counts as too small to send. The next pass therefore sends only
        ' slot 2's A entry again, as 06 00 to device 3.
        WriteSlot(1, 5.00005F)
        m = Motor(1)
        ReadWriteRegisters()
        Assert.Equal({Pk(3, 3, 30, 6, 0)}, m.Result)
        Assert.True(Quiet())
    End Sub

    <Fact>
    Public Sub EncodeOptions_CalibrationStepsAndMirror()
        Connect({"stepsperdegree 3 11.375", "slot 6 to dxp1 3 30-2 C", "slot 7 to dxp1 3 32-2 CM"})
        MOTORS_ResetAllCalibrationValues()
        Calibrations(3) = 10
        WriteSlot(6, 90) : WriteSlot(7, 90)
        Dim m = Motor(2)
        ReadWriteRegisters()
        ' With calibration 10 and 11.375 steps per degree, 90 becomes 80 × 11.375 = 910 = &H38E,
        ' sent as 8E 03. Mirror M negates this to -910, which is FC72 and is sent as 72 FC.
        Assert.Equal({Pk(3, 3, 30, &H8E, 3), Pk(3, 3, 32, &H72, &HFC)}, m.Result)
        ' Destinations keeps the calibrated angle, 80, rather than the step count.
        Assert.Equal(80.0F, Destinations(3))
    End Sub

    <Fact>
    Public Sub DisableReturnPackets_ReadsNoStatusAnswer()
        Connect({"disablereturnpackets", "slot 1 to dxp1 2 30-2"})
        WriteSlot(1, 9)
        MOTORS.ReceivedPackets = 0
        Dim m = Motor(1)
        ReadWriteRegisters()
        m.Wait()
        ' With return packets disabled, the write goes out but no status answer is read or
        ' counted.
        Assert.Equal(0, MOTORS.ReceivedPackets)
    End Sub

    ' A register read lands in its slot.
    <Fact>
    Public Sub SerialToSlot_ReadsRegisterIntoSlot()
        Connect({"dxp1 2 36-2 to slot 2"})
        Dim m = Motor(1, {&H2C, &H1})
        ReadWriteRegisters()
        Assert.Equal({Pk(2, 2, 36, 2)}, m.Result)
        ' The answer bytes 2C 01 are read low byte first as &H12C = 300.
        Assert.Equal(300.0F, ReadSlot(2))
    End Sub

    ' One block read, parts decoded from it.
    <Fact>
    Public Sub Buffer_ReadsBlockOnceAndDecodesParts()
        Connect({"dxp1 3 10-6 to buffer", "buffer 10-2 to slot 3", "buffer 12-4 to slot 4", "buffer 13-1 to slot 5"})
        Dim m = Motor(1, {&H34, &H12, 1, 2, 0, 0})
        ReadWriteRegisters()
        Assert.Equal({Pk(3, 2, 10, 6)}, m.Result)
        ' All three slots come from the single 6-byte read. 34 12 gives 4660, the bytes at 12-15
        ' (1 2 0 0) give 513, and the byte at 13 gives 2.
        Assert.Equal({4660.0F, 513.0F, 2.0F}, {ReadSlot(3), ReadSlot(4), ReadSlot(5)})
    End Sub

    <Fact>
    Public Sub DecodeOptions_F00F01F02MirrorAndCalibration()
        Connect({"milliampereperunit 3 2", "stepsperunit 3 1 4", "dxp1 3 0-12 to buffer",
                 "buffer 0-2 to slot 10 F00", "buffer 2-2 to slot 11 F01", "buffer 4-2 to slot 12 F02",
                 "buffer 6-2 to slot 13 F02", "buffer 8-2 to slot 14 M", "buffer 10-2 to slot 15 C"})
        MOTORS_ResetAllCalibrationValues()
        Calibrations(3) = 10
        Motor(1, {5, &H80, &HA, 4, 100, 0, &HFF, &HFF, 16, 0, 100, 0})
        ReadWriteRegisters()
        ' F00 takes bit 15 as the sign (05 80 gives -5), F01 takes bit 10 as the sign (0A 04 gives
        ' -10), and F02 scales 100 by motor 3's multiplier to 200. M negates 16. For C, 100 is
        ' divided by the receive factor 4 and calibration 10 is added, giving 35.
        Assert.Equal({-5.0F, -10.0F, 200.0F, 0.0F, -16.0F, 35.0F}, Enumerable.Range(10, 6).Select(Function(s) ReadSlot(s)))
        ' Positions keeps the uncalibrated 25.
        Assert.Equal(25.0F, Positions(3))
    End Sub

    <Fact>
    Public Sub DecodeF12_UnrollsTurnsFromFirstReading()
        Connect({"dxp1 3 0-2 to slot 16 F12"})
        ' The reset is needed so the first reading, 4000, is taken as it stands.
        MOTORS_ResetAllMultiturnValues()
        For Each reading In {({4000.0F, &HA0, &HF}), ({4196.0F, 100, 0}), ({4000.0F, &HA0, &HF})}
            Motor(1, {CByte(reading(1)), CByte(reading(2))})
            ReadWriteRegisters()
            ' Going from 4000 to a raw 100 counts as wrapping forward past 4096, giving 4196; the
            ' next 4000 unwinds back.
            Assert.Equal(reading(0), ReadSlot(16))
        Next
    End Sub

    ' An immediate value is written once until the list is rebuilt.
    <Fact>
    Public Sub Immediate_WrittenOncePerListBuild()
        Dim lines() As String = {"12 to dxp1 2 40-2 M"}
        Connect(lines)
        Dim m = Motor(1)
        ReadWriteRegisters()
        ReadWriteRegisters()
        ' 12 with M goes out as -12 = FFF4, sent as F4 FF. The second pass sends nothing.
        Assert.Equal({Pk(2, 3, 40, &HF4, &HFF)}, m.Result)
        Assert.True(Quiet())
        ' The added space changes the script text, so the list is rebuilt and the value is written
        ' once more.
        Script(lines(0) & " ")
        m = Motor(1)
        ReadWriteRegisters()
        m.Wait()
    End Sub

    ' Sync sends the queued writes in one SYNC WRITE; action broadcasts ACTION.
    <Fact>
    Public Sub SyncAndAction_Broadcast()
        Connect({"slot 3 to dxp1 4 8-1 S", "slot 4 to dxp1 5 8-1 S", "sync to dxp1", "action to dxp1"})
        WriteSlot(3, 7) : WriteSlot(4, 300)
        Dim m = Motor(2)
        ReadWriteRegisters()
        ' The sync write is broadcast to address 8 with one byte per motor, then id/value pairs;
        ' 300 keeps only its low byte, 44. ACTION follows, and the queue is left empty.
        Assert.Equal({Pk(&HFE, &H83, 8, 1, 4, 7, 5, 44), Pk(&HFE, 5)}, m.Result)
        Assert.Empty(TransferDataAccumulator)
    End Sub

    <Fact>
    Public Sub Sync_MixedAddressesSendNothing()
        Connect({"slot 3 to dxp1 4 8-1 S", "sync to dxp1", "slot 4 to dxp1 5 9-1 S"})
        WriteSlot(3, 1) : WriteSlot(4, 2)
        Dim m = Motor(1)
        ReadWriteRegisters()
        Assert.Equal({Pk(&HFE, &H83, 8, 1, 4, 1)}, m.Result)
        WriteSlot(3, 5)
        ' Motor 5's entry follows the sync line, so it is still queued from the last pass. With
        ' motor 4's address-8 entry also queued, the sync finds two addresses, sends nothing and
        ' clears the queue.
        ReadWriteRegisters()
        Assert.True(Quiet())
        Assert.Empty(TransferDataAccumulator)
        WriteSlot(3, 6)
        m = Motor(1)
        ReadWriteRegisters()
        Assert.Equal({Pk(&HFE, &H83, 8, 1, 4, 6)}, m.Result)
    End Sub

End Class
