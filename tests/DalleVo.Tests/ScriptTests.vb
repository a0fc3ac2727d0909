Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ScriptTests

    Private Shared Function TransferList() As List(Of TransferFunctions.TransferData)
        Dim f As FieldInfo = GetType(TransferFunctions).GetField("TransferData_List", BindingFlags.NonPublic Or BindingFlags.Static)
        Return DirectCast(f.GetValue(Nothing), List(Of TransferFunctions.TransferData))
    End Function

    ' Job 4: every line kind and setting of a script typed into Form1's RTB.
    <Fact>
    Public Sub Script_BuildsTransferListAndSettings()
        Global.DalleVo.My.MyProject.Forms.Form1.RTB.Text = String.Join(vbLf, {
            "baudrates ""1m 500k 115200""", "baudrateregister 19", "looptimemillisec 5",
            "stepsperdegree 2 11.375", "stepspermm 3 10 20", "milliampereperunit 254 2.69",
            "fps to slot 20", "commands from slot 21", "disablereturnpackets",
            "slot 1 to dxp1 2 30-2 CW ' comment", "dxp1 2 36-2 to slot 2 F01",
            "dxp1 3 0-50 to buffer", "buffer 36-2 to slot 3 M", "buffer 40-1 to slot 4",
            "90 to dxp1 2 30-2", "11.375 to dxp1 3 30-4 C", "action to dxp1", "sync to dxp1",
            "slot 5 to enable", "slot 1 to dxp1 2 30-9", "bogus line", "end", "action to dxp1"})
        Assert.Equal({1000000, 500000, 115200}, MOTORS.BaudRates)
        Assert.Equal(19, MOTORS.BaudRateRegisterIndex)
        Assert.Equal(11.375F, TransferFunctions.StepsPerUnits_Send(2))
        Assert.Equal(10.0F, TransferFunctions.StepsPerUnits_Send(3))
        Assert.Equal(20.0F, TransferFunctions.StepsPerUnits_Receive(3))
        Assert.Equal(2.69F, TransferFunctions.CurrentMultipliers(100))
        Assert.Equal(20, TransferFunctions.SlotForFPS)
        Assert.Equal(21, TransferFunctions.SlotForExternalCommands)
        Assert.Equal(5, TransferFunctions.SlotToEnable)
        Assert.True(TransferFunctions.DisableReturnPackets)
        Dim got As New List(Of String)
        For Each t In TransferList()
            got.Add(String.Join(" ", t.TransferType, t.Slot, t.Device, t.Address, t.NumBytes, t.Options, t.ImmediateValue))
        Next
        Assert.Equal({"SlotToSerial 1 2 30 2 CW 0", "SerialToSlot 2 2 36 2 F01 0", "SerialToBuffer 0 3 0 50  0",
                      "BufferToSlot 3 3 36 2 M 0", "BufferToSlot 4 3 40 1  0", "ImmediateToSerial -1 2 30 2  90",
                      "ImmediateToSerial -1 3 30 4 C 11.375", "Action 0 0 0 0  0", "Sync 0 0 0 0  0"}, got)
    End Sub

End Class
