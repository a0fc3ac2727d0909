
''' <summary>The script's transfer list and the rules of its lines (TransferFunctions, Module_RichTextBox).</summary>
Public Class ScriptTests

    ''' <summary>The transfer list as "type slot device address bytes options value" lines.</summary>
    Friend Shared Function Listed() As List(Of String)
        ' Listed reads the private shared field TransferData_List through reflection; both
        ' NonPublic and Static must be in the flags, or GetField returns Nothing and the loop
        ' below fails.
        Dim f As FieldInfo = GetType(TransferFunctions).GetField("TransferData_List", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim got As New List(Of String)
        For Each t As TransferFunctions.TransferData In DirectCast(f.GetValue(Nothing), IEnumerable)
            ' The seven fields are joined with single spaces, so an empty Options shows as two
            ' spaces in a row, as in "BufferToSlot 4 3 40 1  0". One string compare then checks
            ' type, slot, device, address, byte count, options and value together.
            got.Add(String.Join(" ", t.TransferType, t.Slot, t.Device, t.Address, t.NumBytes, t.Options, t.ImmediateValue))
        Next
        Return got
    End Function

    ' Every line kind and setting of a script typed into Form1's RTB.
    <Fact>
    Public Sub Script_BuildsTransferListAndSettings()
        ' Only nine of these lines are expected to become list entries. "slot 1 to dxp1 2 30-9",
        ' "bogus line" and the "action to dxp1" after "end" leave nothing, while the settings
        ' lines change only the shared values checked next.
        Script("baudrates ""1m 500k 115200""", "baudrateregister 19", "looptimemillisec 5",
               "stepsperdegree 2 11.375", "stepspermm 3 10 20", "milliampereperunit 254 2.69",
               "fps to slot 20", "commands from slot 21", "disablereturnpackets",
               "slot 1 to dxp1 2 30-2 CW ' comment", "dxp1 2 36-2 to slot 2 F01",
               "dxp1 3 0-50 to buffer", "buffer 36-2 to slot 3 M", "buffer 40-1 to slot 4",
               "90 to dxp1 2 30-2", "11.375 to dxp1 3 30-4 C", "action to dxp1", "sync to dxp1",
               "slot 5 to enable", "slot 1 to dxp1 2 30-9", "bogus line", "end", "action to dxp1")
        ' The suffixes scale the values: "1m" becomes 1000000 and "500k" becomes 500000, and a
        ' bare number is taken as it stands.
        Assert.Equal({1000000, 500000, 115200}, MOTORS.BaudRates)
        Assert.Equal(19, MOTORS.BaudRateRegisterIndex)
        ' "stepsperdegree" gives motor 2 only a send factor, while "stepspermm 3 10 20" gives
        ' motor 3 a send factor of 10 and a separate receive factor of 20.
        Assert.Equal(11.375F, TransferFunctions.StepsPerUnits_Send(2))
        Assert.Equal(10.0F, TransferFunctions.StepsPerUnits_Send(3))
        Assert.Equal(20.0F, TransferFunctions.StepsPerUnits_Receive(3))
        Assert.Equal(2.69F, TransferFunctions.CurrentMultipliers(100))
        Assert.Equal(20, TransferFunctions.SlotForFPS)
        Assert.Equal(21, TransferFunctions.SlotForExternalCommands)
        Assert.Equal(5, TransferFunctions.SlotToEnable)
        Assert.True(TransferFunctions.DisableReturnPackets)
        ' Entries with no slot carry 0, and immediate writes carry slot -1 with their value in the
        ' last field (90, 11.375). The buffer read keeps its device and range with slot 0.
        Assert.Equal({"SlotToSerial 1 2 30 2 CW 0", "SerialToSlot 2 2 36 2 F01 0", "SerialToBuffer 0 3 0 50  0",
                      "BufferToSlot 3 3 36 2 M 0", "BufferToSlot 4 3 40 1  0", "ImmediateToSerial -1 2 30 2  90",
                      "ImmediateToSerial -1 3 30 4 C 11.375", "Action 0 0 0 0  0", "Sync 0 0 0 0  0"}, Listed())
        ' Settings come from the script alone: a line taken out takes its setting with it.
        Script("end")
        ' Loading a script that holds only "end" drops motor 3's factors to 0, so each load starts
        ' its settings from zero and none carry over from the last script.
        Assert.Equal({0F, 0F}, {TransferFunctions.StepsPerUnits_Send(3), TransferFunctions.StepsPerUnits_Receive(3)})
    End Sub

    <Fact>
    Public Sub AddressAndOptionChecks()
        ' DecodeAddress takes "address-bytes" and a byte limit. A count of 0 or one above the
        ' limit fails, and with limit 254, "250-5" fails while "250-4" passes.
        Assert.False(DecodeAddress("5-0", 4))
        Assert.False(DecodeAddress("5-5", 4))
        Assert.False(DecodeAddress("250-5", 254))
        Assert.True(DecodeAddress("250-4", 4))
        ' Slot-to-serial options refuse a repeated letter and the pair S with U, yet accept
        ' "a-w_M".
        Assert.False(ValidOptions_SlotToSerial("CC"))
        Assert.False(ValidOptions_SlotToSerial("SU"))
        Assert.True(ValidOptions_SlotToSerial("a-w_M"))
        ' Serial-to-slot options refuse a second F code and F03, but accept F12 together with M
        ' and C.
        Assert.False(ValidOptions_SerialToSlot("F01F01"))
        Assert.False(ValidOptions_SerialToSlot("F03"))
        Assert.True(ValidOptions_SerialToSlot("F12MC"))
        Assert.False(ValidOptions_BufferToSlot("S"))
    End Sub

    <Fact>
    Public Sub SyncRangesSlotNumbersBaudRatesAndSections()
        ' A second S line with another range is left out until a sync line clears the range.
        Script("slot 1 to dxp1 2 30-2 S", "slot 2 to dxp1 3 32-2 S", "sync to dxp1", "slot 3 to dxp1 4 32-2 S",
               "slot 0001 to dxp1 2 30-2", "dxp1 2 30-2 to slot 1000", "baudrates ""5k""")
        ' The second S line writes address 32 while the first wrote 30, so it is dropped. After
        ' the sync line, address 32 is accepted. The slot numbers 0001 and 1000 give no entry.
        Assert.Equal({"SlotToSerial 1 2 30 2 S 0", "Sync 0 0 0 0  0", "SlotToSerial 3 4 32 2 S 0"}, Listed())
        ' One refused value, such as 5000 here or 20000000 below, empties the whole list rather
        ' than being skipped.
        Assert.Empty(MOTORS.BaudRates)
        Script("baudrates ""9600 20m""")
        Assert.Empty(MOTORS.BaudRates)
        Script("baudrates ""9600 10m""")
        Assert.Equal({9600, 10000000}, MOTORS.BaudRates)
        ' The selector slot picks the live section; without one, every section is loaded.
        Dim lines() As String = {"slot 1 to dxp1 2 30-2", "section 1", "slot 2 to dxp1 2 32-2", "section 2", "slot 3 to dxp1 2 34-2"}
        ' With no sectionselectorslot line, all three lines load and the section markers have no
        ' effect.
        Script(lines)
        Assert.Equal(3, Listed.Count)
        Script(lines.Concat({"sectionselectorslot 30"}).ToArray)
        ' UpdateSectionSelector must run after the slot write for the list to change. Value 2
        ' keeps the lines before "section 1" plus section 2's line, and value 1 keeps section 1's
        ' line instead.
        WriteSlot(30, 2) : UpdateSectionSelector()
        Assert.Equal({"SlotToSerial 1 2 30 2  0", "SlotToSerial 3 2 34 2  0"}, Listed())
        WriteSlot(30, 1) : UpdateSectionSelector()
        Assert.Equal({"SlotToSerial 1 2 30 2  0", "SlotToSerial 2 2 32 2  0"}, Listed())
    End Sub

End Class
