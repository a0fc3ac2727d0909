' Checks the pre-split tokens of command lines (slot, serial, buffer, action, sync, baud rate and
' loop-time lines) against fixed token positions, keywords and numeric ranges, returning False at
' the first mismatch. Address tokens of the form index-count go through DecodeAddress, which also
' leaves the decoded values in AddressIndex and AddressBytes for other code to read. Option
' strings are checked by deleting each permitted code once and requiring nothing to remain.
' Slot-to-serial lines whose options contain s must all share one address until
' SyncLineEncountered clears the recorded one, so validation state carries across lines in the
' order they are checked.
Imports System.Math


Module Module_RichTextBox

    ' =====================================================================================
    '   DECODE AND VALIDATE COMMANDS
    ' =====================================================================================
    Friend RTB_Lines() As String

    ''' <summary>
    ''' Last address decoded by DecodeAddress; overwritten on every call, even one that returns
    ''' False, so read them only right after a True result.
    ''' </summary>
    Friend AddressIndex As Byte
    Friend AddressBytes As Byte
    Private SyncAddrBytes As Integer
    ''' <summary>
    ''' -1 means no sync address has been recorded since start or since SyncLineEncountered;
    ''' otherwise it holds the index from the first sync slot-to-serial line, paired with
    ''' SyncAddrBytes.
    ''' </summary>
    Private SyncAddrIndex As Integer = -1


    ' ===========================================================================================
    '   Validations
    ' ===========================================================================================

    ' =====================================================================================
    '   OPTIONS VALIDATION
    ' =====================================================================================

    Friend Function ValidOptions_SlotToSerial(ByVal s As String) As Boolean
        ' remove the valid ones by replacing with nulls
        s = s.Replace("-", "")
        s = s.Replace("_", "")
        s = s.ToUpper.Trim

        ' Dashes and underscores are only separators, so "a-s" becomes "AS"; an empty or
        ' separator-only string means no options and is accepted.
        If s = "" Then Return True
        ' S and U together are rejected here; U alone also fails later because nothing removes it.
        If s.Contains("S") And s.Contains("U") Then Return False

        ' Replace with start 1 and count 1 removes only the first occurrence of each code, so "AS"
        ' ends empty and passes while "SS" leaves "S" and fails; each option may appear once.
        s = Replace(s, "A", "", 1, 1) ' avoid sync
        s = Replace(s, "S", "", 1, 1) ' stop sync
        s = Replace(s, "W", "", 1, 1)
        s = Replace(s, "M", "", 1, 1) ' motor tachometer simulation
        s = Replace(s, "C", "", 1, 1) ' Continuous
        Return s = ""
    End Function


    Friend Function ValidOptions_SerialToSlot(ByVal s As String) As Boolean
        ' remove the valid ones by replacing with nulls
        s = s.Replace("-", "")
        s = s.Replace("_", "")
        s = s.ToUpper.Trim

        If s = "" Then Return True

        ' The three-character codes are removed before the single letters; "F01MC" loses F01, then
        ' M, then C, and returns True, while a repeated code such as "F01F01" leaves "F01" and
        ' fails.
        s = Replace(s, "F00", "", 1, 1) ' no direction correction, no range limits
        s = Replace(s, "F01", "", 1, 1) ' no direction correction   range limits
        s = Replace(s, "F02", "", 1, 1)   ' direction correction    range limits
        s = Replace(s, "F12", "", 1, 1)   ' directionxor correction  range limits
        s = Replace(s, "M", "", 1, 1)  ' motor tachometer simulation
        s = Replace(s, "C", "", 1, 1) ' Continuous
        Return (s = "")
    End Function


    Friend Function ValidOptions_BufferToSlot(ByVal s As String) As Boolean
        ' remove the valid ones by replacing with nulls
        s = s.Replace("-", "")
        s = s.Replace("_", "")
        s = s.ToUpper.Trim
        ' Accepts the same codes as ValidOptions_SerialToSlot.
        If s = "" Then Return True

        s = Replace(s, "F00", "", 1, 1) ' no direction correction, no range limits
        s = Replace(s, "F01", "", 1, 1) ' no direction correction   range limits
        s = Replace(s, "F02", "", 1, 1) ' direction correction    range limits
        s = Replace(s, "F12", "", 1, 1) ' directionxor correction  range limits
        s = Replace(s, "M", "", 1, 1)   ' motor tachometer simulation
        s = Replace(s, "C", "", 1, 1)   ' continuous
        Return (s = "")
    End Function


    ' =====================================================================================
    '   VALIDATE LINES
    ' =====================================================================================

    '   I 5001   to Dxp1  13  82  65  525 C
    '   s   t   to  d   dev  add  IDX_I16 Options

    Friend Function ValidLine_ImmediateToSerial(ByVal sa() As String) As Boolean
        ' Unlike the slot lines, tokens are read from index 0, so the number is sa(0) and the
        ' address is sa(4); keyword tests are case-sensitive against lowercase "to" and "dxp1".
        If Not IsNumeric(sa(0)) Then Return False
        If sa(1) <> "to" Then Return False
        If sa(2) <> "dxp1" Then Return False
        If Not IsNumeric(sa(3)) Then Return False
        If Not ValidDevice(sa(3)) Then Return False
        ' Addresses here may span at most 4 bytes; options are checked only when exactly six
        ' tokens are present, so further tokens are ignored.
        If Not DecodeAddress(sa(4), 4) Then Return False
        If sa.Length = 6 Then
            If Not ValidOptions_SlotToSerial(sa(5)) Then Return False
        End If
        Return True

    End Function


    '   T 5500   to Dxp1  3   82  65  525  C 
    '   s   t   to  d  dev  add   Multiplier  IDX_I16  Options

    Friend Function ValidLine_SlotToSerial(ByVal sa() As String) As Boolean
        ' Fixed indices are read without a length check, so an array shorter than the layout
        ' raises IndexOutOfRangeException instead of returning False.
        If Not IsNumeric(sa(1)) Then Return False
        If Not ValidSlotNumbers(sa(1)) Then Return False
        If sa(2) <> "to" Then Return False
        If sa(3) <> "dxp1" Then Return False
        If Not IsNumeric(sa(4)) Then Return False
        If Not ValidDevice(sa(4)) Then Return False
        If Not DecodeAddress(sa(5), 4) Then Return False

        ' Runs before the option check, so the sync address is recorded or compared even if the
        ' options then fail.
        If Not Valid_SlotToSerial_WithSync(sa) Then Return False

        If sa.Length = 7 Then
            If Not ValidOptions_SlotToSerial(sa(6)) Then Return False
        End If
        Return True
    End Function

    '   M 12 82 65 to slot 5  F01
    Friend Function ValidLine_SerialToSlot(ByVal sa() As String) As Boolean
        ' Layout: sa(1) device, sa(2) address of up to 4 bytes, sa(5) slot 1 to 999, optional
        ' sa(6) options.
        If Not IsNumeric(sa(1)) Then Return False 'device
        If Not ValidDevice(sa(1)) Then Return False
        If Not DecodeAddress(sa(2), 4) Then Return False
        If sa(3) <> "to" Then Return False
        If sa(4) <> "slot" Then Return False
        If Not IsNumeric(sa(5)) Then Return False
        If Not ValidSlotNumbers(sa(5)) Then Return False

        If sa.Length = 7 Then
            If Not ValidOptions_SerialToSlot(sa(6)) Then Return False
        End If
        Return True
    End Function


    Friend Function ValidLine_Action(ByVal sa() As String) As Boolean
        If sa(0) <> "action" Then Return False
        If sa(1) <> "to" Then Return False
        If sa(2) <> "dxp1" Then Return False
        Return True
    End Function

    Friend Function ValidLine_Sync(ByVal sa() As String) As Boolean
        If sa(0) <> "sync" Then Return False
        If sa(1) <> "to" Then Return False
        If sa(2) <> "dxp1" Then Return False
        Return True
    End Function

    '   S 12 8-2 to buffer
    Friend Function ValidLine_SerialToBuffer(ByVal sa() As String) As Boolean
        If Not IsNumeric(sa(1)) Then Return False 'device
        If Not ValidDevice(sa(1)) Then Return False
        ' A buffer transfer allows up to 254 bytes, the most DecodeAddress can accept, as in
        ' "0-254".
        If Not DecodeAddress(sa(2), 254) Then Return False
        If sa(3) <> "to" Then Return False
        If sa(4) <> "buffer" Then Return False
        Return True
    End Function

    '8-2 82 65 to slot 5  F01
    Friend Function ValidLine_BufferToSlot(ByVal sa() As String) As Boolean
        ' The address is the first field here; sa(4) is the slot and sa(5) the optional options.
        If Not DecodeAddress(sa(1), 4) Then Return False
        If sa(2) <> "to" Then Return False
        If sa(3) <> "slot" Then Return False
        If Not IsNumeric(sa(4)) Then Return False
        If Not ValidSlotNumbers(sa(4)) Then Return False
        If sa.Length = 6 Then
            If Not ValidOptions_BufferToSlot(sa(5)) Then Return False
        End If
        Return True
    End Function


    Friend Function ValidLine_SectionSelectionSlot(ByVal sa() As String) As Boolean

        If Not IsNumeric(sa(1)) Then Return False
        ' The range 1 to 999 is tested with Val, without the three-character limit that
        ' ValidSlotNumbers applies.
        If Val(sa(1)) < 1 Then Return False
        If Val(sa(1)) > 999 Then Return False

        Return True
    End Function


    Friend Function ValidLine_FpsToSlot(ByVal sa() As String) As Boolean
        If sa(1) <> "to" Then Return False
        If sa(2) <> "slot" Then Return False
        If Not IsNumeric(sa(3)) Then Return False
        If Val(sa(3)) < 1 Then Return False
        If Val(sa(3)) > 999 Then Return False
        Return True
    End Function


    Friend Function ValidLine_CommandsFromSlot(ByVal sa() As String) As Boolean
        If sa(1) <> "from" Then Return False
        If sa(2) <> "slot" Then Return False
        If Not IsNumeric(sa(3)) Then Return False
        If Val(sa(3)) < 1 Then Return False
        If Val(sa(3)) > 999 Then Return False

        Return True
    End Function


    Private Function ValidDevice(ByVal s As String) As Boolean
        Dim Num As Integer : Num = CInt(Val(s))
        ' Accepts 1 to 254; Val ignores trailing non-digits, which is why callers test IsNumeric
        ' first.
        If Num > 0 And Num < 255 Then Return True Else Return False
    End Function

    Private Function ValidSlotNumbers(ByVal s1 As String) As Boolean
        ' The length test rejects zero-padded values such as "0005" even though their value is 5.
        If s1.Length > 3 Then Return False

        Dim d1 As Int32 = CInt(Val(s1))
        If d1 < 1 Then Return False
        If d1 > 999 Then Return False
        Return True
    End Function

    Friend Function ValidLine_BaudRates(ByVal sa() As String) As Boolean
        ' Rates are separated by single spaces inside the second token; every one must lie between
        ' 9600 and 10000000 after its suffix is applied.
        Dim psa() As String = sa(1).Split(" "c)
        Dim i As Int32
        For i = 0 To psa.Length - 1
            If Not ValidBaudRate(psa(i)) Then Return False
        Next
        Return True
    End Function
    Friend Function GetBaudRatesArray(ByVal sa() As String) As Int32()
        ' Uses the same split as ValidLine_BaudRates, so the array lines up with what was
        ' validated.
        Dim psa() As String = sa(1).Split(" "c)
        Dim ia(psa.Length - 1) As Int32
        Dim i As Int32
        For i = 0 To psa.Length - 1
            ia(i) = StringToBaudRate(psa(i))
        Next
        Return ia
    End Function
    Private Function ValidBaudRate(ByVal s As String) As Boolean
        Dim i As Int32 = StringToBaudRate(s)
        If i < 9600 Then Return False
        If i > 10000000 Then Return False
        Return True
    End Function
    Private Function StringToBaudRate(ByVal s As String) As Int32
        Dim i As Int32 = StringToInt32(s)
        ' Only lowercase k and m scale the value, by 1000 and 1000000, applied to whatever
        ' StringToInt32 returns for the whole string.
        If s.EndsWith("k") Then i *= 1000
        If s.EndsWith("m") Then i *= 1000000
        Return i
    End Function

    ' =====================================================================================
    '   BAUD RATES
    ' =====================================================================================

    Friend Function ValidLine_BaudRateRegister(ByVal sa() As String) As Boolean
        ' AndAlso keeps ValidRegister from running on non-numeric input, although it repeats the
        ' IsNumeric test itself.
        If IsNumeric(sa(1)) AndAlso ValidRegister(sa(1)) Then Return True
        Return False
    End Function


    Private Function ValidRegister(ByVal s As String) As Boolean
        If Not IsNumeric(s) Then Return False
        ' 0 to 255 inclusive, the range of a byte.
        If Val(s) < 0 Or Val(s) > 255 Then Return False
        Return True
    End Function

    ' =====================================================================================
    '   LOOP TIME
    ' =====================================================================================

    Friend Function ValidLoopTimeMillisec(ByVal s As String) As Boolean
        ' 0 to 100 inclusive; there is no IsNumeric test, and Val of a non-numeric string is 0,
        ' which passes.
        If Val(s) < 0 Or Val(s) > 100 Then Return False
        Return True
    End Function
    ' =====================================================================================
    '   DECODE
    ' =====================================================================================

    Friend Function DecodeSlot(ByVal s As String) As Int32
        Return StringToInt32(s)
    End Function

    Friend Function DecodeDevice(ByVal s As String) As Byte
        Return StringToByte(s)
    End Function


    Friend Function DecodeAddress(ByVal s As String, ByVal MaxBytes As Integer) As Boolean
        Dim sa() As String = s.Split("-"c)
        ' Exactly one dash is required: "8-2" gives index 8 and 2 bytes, while "8" or "8-2-1"
        ' fail.
        If sa.Length <> 2 Then Return False
        AddressIndex = StringToByte(sa(0))
        AddressBytes = StringToByte(sa(1))
        ' The fields are assigned before these range checks, so a False result still overwrites
        ' them.
        If AddressBytes < 1 Then Return False
        If AddressBytes > MaxBytes Then Return False

        ' Index plus count must stay within 254: "250-4" passes at 254 and "252-4" fails at 256;
        ' CInt makes the sum an Integer so two Bytes cannot overflow.
        If CInt(AddressIndex) + AddressBytes > 254 Then Return False
        Return True
    End Function


    Private Function Valid_SlotToSerial_WithSync(ByVal sa() As String) As Boolean
        ' Lines without a seventh token, or without a lowercase s in it, are outside the sync
        ' rule.
        If sa.Length <= 6 Then Return True
        If Not sa(6).Contains("s") Then Return True
        ' Re-decodes sa(5) so AddressIndex and AddressBytes hold this line's address; the result
        ' is ignored because ValidLine_SlotToSerial has already validated sa(5).
        DecodeAddress(sa(5), 4)

        ' The first sync line since the last reset fixes the address; with 13-4 recorded, a later
        ' sync line using 13-2 or 17-4 is rejected.
        If SyncAddrIndex < 0 Then
            SyncAddrIndex = AddressIndex
            SyncAddrBytes = AddressBytes
        Else
            If SyncAddrIndex <> AddressIndex Then Return False
            If SyncAddrBytes <> AddressBytes Then Return False
        End If

        Return True
    End Function

    Friend Sub SyncLineEncountered()
        ' Only the index is reset; the -1 sentinel makes the next sync line record fresh values,
        ' so SyncAddrBytes need not be cleared.
        SyncAddrIndex = -1
    End Sub

End Module
