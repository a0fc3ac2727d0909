Public Class SlotsTests

    ' The slots are shared live with a second process, the slots stand-in built on the same file.
    <Fact>
    Public Sub Slots_SharedWithSecondProcess()
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SlotsStandIn/bin/Debug/net48/SlotsStandIn.exe")
        Dim run = Function(args As String) As String
                      Dim p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                      Dim out As String = p.StandardOutput.ReadToEnd.Trim
                      p.WaitForExit()
                      Return out
                  End Function
        run("set 7 3.25")
        Assert.Equal(3.25F, ReadSlot(7))
        WriteString(8, "hello slot")
        Assert.Equal("hello slot", run("gettext 8"))
    End Sub

End Class
