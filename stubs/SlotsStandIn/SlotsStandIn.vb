''' <summary>
''' Stand-in for the suite's other programs, not part of DalleVo itself. It compiles DalleVo's own
''' Pribevel.Slots file and reads or writes one slot's value or text, so a person can feed
''' DalleVo's slots and read its results.
'''   SlotsStandIn get N | set N VALUE | gettext N | settext N TEXT
''' </summary>
Module SlotsStandIn

    Function Main(ByVal args() As String) As Integer
        If args.Length >= 2 Then
            Dim slot As Integer = CInt(args(1))
            Select Case args(0)
                Case "get"
                    Console.WriteLine(ReadSlot(slot).ToString(Globalization.CultureInfo.InvariantCulture))
                    Return 0
                Case "set"
                    If args.Length = 3 Then WriteSlot(slot, CSng(Val(args(2)))) : Return 0
                Case "gettext"
                    Console.WriteLine(ReadString(slot))
                    Return 0
                Case "settext"
                    WriteString(slot, String.Join(" ", args.Skip(2))) : Return 0
            End Select
        End If
        Console.WriteLine("usage: SlotsStandIn get N | set N VALUE | gettext N | settext N TEXT")
        Return 1
    End Function

End Module
