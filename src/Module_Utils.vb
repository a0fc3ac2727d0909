Imports System.Runtime.InteropServices

Module Module_Utils

    ' =======================================================================================
    '   GLOBALS
    ' =======================================================================================
    Friend ConnectionEnabled As Boolean = False
    ''' <summary>
    ''' False while the program itself fills or changes the boxes, so their events do nothing.
    ''' </summary>
    Friend EventsAreEnabled As Boolean = False
    Friend FirmwareFilePathAndName As String = ""

    ' =======================================================================================
    '   CONVERSIONS
    ' =======================================================================================

    Friend Function SingleToInt32(ByVal value As Single) As Int32
        ' Rounded, and held inside the Int32 range so a large slot value cannot throw.
        If Single.IsNaN(value) Then Return 0
        If value >= Int32.MaxValue Then Return Int32.MaxValue
        If value <= Int32.MinValue Then Return Int32.MinValue
        Return CInt(Math.Round(value))
    End Function

    Friend Function StringToInt32(ByVal s As String) As Int32
        ' Val reads the leading number only: "500k" gives 500, and text with no number gives 0.
        Dim d As Double = Val(s)
        If d >= Int32.MaxValue Then Return Int32.MaxValue
        If d <= Int32.MinValue Then Return Int32.MinValue
        Return CInt(Math.Truncate(d))
    End Function

    Friend Function StringToByte(ByVal s As String) As Byte
        Dim i As Int32 = StringToInt32(s)
        If i < 0 Then Return 0
        If i > 255 Then Return 255
        Return CByte(i)
    End Function

    Friend Function StringToSingle(ByVal s As String) As Single
        ' Val always takes "." as the decimal point, whatever the machine's culture.
        Return CSng(Val(s))
    End Function

    Friend Function ReplaceMultipleSpacesAndTabAndTrim(ByVal s As String) As String
        s = s.Replace(vbTab, " ")
        While s.Contains("  ")
            s = s.Replace("  ", " ")
        End While
        Return s.Trim
    End Function

    ' =======================================================================================
    '   SMOOTHING
    ' =======================================================================================

    ''' <summary>
    ''' Moves value towards NewValue. The factor is the weight kept by the old value; a large
    ''' relative change raises it to a higher power, so big jumps are followed faster.
    ''' </summary>
    Friend Sub SmoothValue_Pow_Adaptive(ByRef value As Double, ByVal NewValue As Double, ByVal factor As Double)
        Dim change As Double = Math.Abs(NewValue - value) / Math.Max(Math.Abs(value), 1)
        Dim k As Double = Math.Pow(factor, 1 + change)
        value = value * k + NewValue * (1 - k)
    End Sub

    ' =======================================================================================
    '   SCHEDULER PRECISION
    ' =======================================================================================
    <DllImport("winmm.dll")>
    Private Function timeBeginPeriod(ByVal uPeriod As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Private Function timeEndPeriod(ByVal uPeriod As Integer) As Integer
    End Function

    Friend Sub SchedulerMaxPrecision()
        ' 1 ms timer period where winmm exists; elsewhere (Mono) the call fails and is skipped.
        Try : timeBeginPeriod(1) : Catch : End Try
    End Sub

    Friend Sub SchedulerDefaultPrecision()
        Try : timeEndPeriod(1) : Catch : End Try
    End Sub

End Module
