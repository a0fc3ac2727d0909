Imports System.IO.Ports

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the tests to the program as it runs: Form1's default instance, a socat pty pair whose far
''' end the test reads and answers as the motor would, and message boxes closed from another thread.
''' </summary>
Friend Module Harness
    Private FarEnd As SerialPort

    Friend ReadOnly Property Form1 As Global.DalleVo.Form1
        Get
            Return Global.DalleVo.My.MyProject.Forms.Form1
        End Get
    End Property

    Friend ReadOnly Property Options As Global.DalleVo.Form_Options
        Get
            Global.DalleVo.My.MyProject.Forms.Form_Options.Show()
            Return Global.DalleVo.My.MyProject.Forms.Form_Options
        End Get
    End Property

    ''' <summary>Types the script into Form1's editor, which rebuilds the transfer list.</summary>
    Friend Sub Script(ParamArray lines() As String)
        Form1.RTB.Text = String.Join(vbLf, lines)
    End Sub

    ''' <summary>Opens the program's port on one end of the pair and empties the motor's end.</summary>
    Friend Sub Connect(Optional ByVal lines() As String = Nothing)
        FastTimer_Stop()
        ' The tests run ReadWriteRegisters on their own thread, as the fast thread would.
        StopThreadFlag = False
        FastTimer_Calls_MotorID_Reply = False
        Script(If(lines, {}))
        COM_Open("/tmp/dallevo_test_A", 1000000)
        If FarEnd Is Nothing Then
            FarEnd = New SerialPort("/tmp/dallevo_test_B", 1000000) With {.ReadTimeout = 3000}
            FarEnd.Open()
        End If
        Thread.Sleep(30)
        FarEnd.DiscardInBuffer()
    End Sub

    ''' <summary>The next n bytes the program sent.</summary>
    Friend Function Take(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte, got As Integer
        While got < n : got += FarEnd.Read(b, got, n - got) : End While
        Return b
    End Function

    Friend Function Quiet() As Boolean
        Thread.Sleep(300)
        Return FarEnd.BytesToRead = 0
    End Function

    ''' <summary>A packet FF FF ID LEN INSTR PARAMS CHECKSUM, built here to compare byte for byte.</summary>
    Friend Function Pk(ByVal id As Byte, ByVal instr As Byte, ParamArray params() As Byte) As Byte()
        Dim p As New List(Of Byte) From {&HFF, &HFF, id, CByte(params.Length + 2), instr}
        p.AddRange(params)
        p.Add(CByte(255 - (p.Skip(2).Sum(Function(x) CInt(x)) Mod 256)))
        Return p.ToArray
    End Function

    ''' <summary>
    ''' Plays the motor on another thread for count packets: a read gets the next of data (or
    ''' zeros), a write to one ID gets a status answer, a broadcast nothing.
    ''' </summary>
    Friend Function Motor(ByVal count As Integer, ParamArray data()() As Byte) As Task(Of List(Of Byte()))
        Return Task.Run(Function()
                            Dim got As New List(Of Byte()), r As Integer
                            For i As Integer = 1 To count
                                Dim h() As Byte = Take(4)
                                Dim p() As Byte = h.Concat(Take(h(3))).ToArray
                                got.Add(p)
                                Dim answer() As Byte = {}
                                If p(4) = 2 Then answer = If(r < data.Length, data(r), New Byte(p(6) - 1) {}) : r += 1
                                If p(2) <> &HFE Then FarEnd.Write(Pk(p(2), 0, answer), 0, answer.Length + 6)
                            Next
                            Return got
                        End Function)
    End Function

    ''' <summary>Lets the window's events run until condition holds, for at most 4 s.</summary>
    Friend Function Pump(ByVal condition As Func(Of Boolean)) As Boolean
        Dim t As Stopwatch = Stopwatch.StartNew
        While Not condition() And t.ElapsedMilliseconds < 4000
            Application.DoEvents() : Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>Runs action while another thread closes the program's message boxes; gives their count.</summary>
    Friend Function Boxes(ByVal action As Action) As Integer
        Dim closed As New HashSet(Of Form), done As Boolean
        Dim t As New Thread(Sub()
                                While Not done
                                    Try
                                        For Each f As Form In Application.OpenForms
                                            If f.Text = "Message from DalleVo" AndAlso closed.Add(f) Then f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                                        Next
                                    Catch
                                    End Try
                                    Thread.Sleep(50)
                                End While
                            End Sub)
        t.Start()
        action()
        done = True
        t.Join()
        Return closed.Count
    End Function

End Module
