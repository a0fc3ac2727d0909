''' <summary>
''' Stand-in for the serial servo motors (a device), not part of DalleVo itself. It opens the far
''' end of a socat pty pair as a plain file and serves the motor IDs given on its command line, each
''' with 256 registers. It answers instruction packets FF FF ID LEN INSTR PARAMS CHECKSUM from those
''' registers, and takes the firmware loader's frames after the 16-byte start sequence. It writes
''' one line on standard output for each packet or frame it takes.
'''   MotorStandIn [--idregister N] PATH ID [ID ...]
''' </summary>
Module MotorStandIn

    Private Class Motor
        Public Registers(255) As Byte
        Public Pending As Byte()
        Public PendingAddress As Integer
    End Class

    Private Motors As New List(Of Motor)
    Private IDRegister As Integer = 3
    Private Port As IO.FileStream
    Private PortOut As IO.FileStream
    ' The raw sequence FirmwareUpload writes before the loader's first frame.
    Private ReadOnly LoaderStart() As Byte = {40, 211, 77, 142, 17, 192, 229, 115, 16, 10, 198, 118, 172, 78, 159, 132}

    Function Main(ByVal args() As String) As Integer
        Dim i As Integer = 0
        If args.Length > 1 AndAlso args(0) = "--idregister" Then IDRegister = CInt(args(1)) : i = 2
        If args.Length < i + 2 Then
            Console.WriteLine("usage: MotorStandIn [--idregister N] PATH ID [ID ...]")
            Return 1
        End If
        ' Two streams: under Mono a ReadWrite stream sends the bytes it has read in front of its next write.
        Port = New IO.FileStream(args(i), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
        PortOut = New IO.FileStream(args(i), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
        For Each a As String In args.Skip(i + 1)
            Dim m As New Motor
            m.Registers(IDRegister) = CByte(a)
            Motors.Add(m)
        Next
        Console.WriteLine("motors " & String.Join(", ", args.Skip(i + 1)) & " on " & args(i) & ", ID register " & IDRegister)
        Dim window As New List(Of Byte)
        Do
            Dim b As Integer = Port.ReadByte()
            If b < 0 Then Threading.Thread.Sleep(10) : Continue Do
            window.Add(CByte(b))
            If window.Count > 16 Then window.RemoveAt(0)
            If window.SequenceEqual(LoaderStart) Then
                Console.WriteLine("loader: start sequence")
                RunLoader()
                window.Clear()
            ElseIf b = &HFF AndAlso window.Count >= 2 AndAlso window(window.Count - 2) = &HFF Then
                ReadPacket()
                window.Clear()
            End If
        Loop
    End Function

    Private Function ReadBytes(ByVal n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = Port.Read(buf, got, n - got)
            If r <= 0 Then Threading.Thread.Sleep(10) Else got += r
        End While
        Return buf
    End Function

    Private Function Hex(ByVal data As IEnumerable(Of Byte)) As String
        Return String.Join(" ", data.Select(Function(x) x.ToString("X2")))
    End Function

    '----- Packets
    Private Sub ReadPacket()
        Dim head() As Byte = ReadBytes(2)
        Dim id As Byte = head(0)
        Dim len As Integer = head(1)
        If len < 2 Then Console.WriteLine("packet to " & id & " with length " & len & ": ignored") : Return
        Dim body() As Byte = ReadBytes(len)
        Dim instr As Byte = body(0)
        Dim params() As Byte = body.Skip(1).Take(len - 2).ToArray
        Dim sum As Integer = id + len + body.Take(len - 1).Sum(Function(x) CInt(x))
        Dim good As Boolean = CByte((Not sum) And &HFF) = body(len - 1)
        Dim addr As String = If(params.Length > 0, " address " & params(0), "")
        Console.WriteLine("motor " & id & " instruction " & instr.ToString("X2") & addr & " bytes [" & Hex(params) & "] checksum " & If(good, "good", "bad"))
        If Not good Then Return

        Dim targets As List(Of Motor) = Motors.Where(Function(m) id = &HFE Or m.Registers(IDRegister) = id).ToList
        Select Case instr
            Case &H2
                If id = &HFE Or params.Length < 2 Then Return
                For Each m In targets
                    Dim count As Integer = Math.Min(params(1), 256 - params(0))
                    Answer(id, m.Registers.Skip(params(0)).Take(count).ToArray)
                Next
            Case &H3, &H4
                If params.Length < 1 Then Return
                Dim data() As Byte = params.Skip(1).ToArray
                For Each m In targets
                    If instr = &H3 Then
                        Store(m, params(0), data)
                    Else
                        m.Pending = data : m.PendingAddress = params(0)
                    End If
                Next
                If id <> &HFE Then
                    For Each m In targets : Answer(id, New Byte() {}) : Next
                End If
            Case &H5
                For Each m In targets
                    If m.Pending IsNot Nothing Then Store(m, m.PendingAddress, m.Pending) : m.Pending = Nothing
                Next
            Case &H83
                If params.Length < 2 Then Return
                Dim count As Integer = params(1)
                Dim p As Integer = 2
                While p + count < params.Length
                    For Each m In Motors.Where(Function(x) x.Registers(IDRegister) = params(p)).ToList
                        Store(m, params(0), params.Skip(p + 1).Take(count).ToArray)
                    Next
                    p += count + 1
                End While
        End Select
    End Sub

    Private Sub Store(ByVal m As Motor, ByVal address As Integer, ByVal data() As Byte)
        For k As Integer = 0 To data.Length - 1
            If address + k < 256 Then m.Registers(address + k) = data(k)
        Next
    End Sub

    Private Sub Answer(ByVal id As Byte, ByVal data() As Byte)
        ' The byte after the length is always 0 here, so no answer ever reports a fault, unlike
        ' the real motors, whose status packets carry error flags in that byte.
        Dim packet As New List(Of Byte) From {&HFF, &HFF, id, CByte(data.Length + 2), 0}
        packet.AddRange(data)
        Dim sum As Integer = packet.Skip(2).Sum(Function(x) CInt(x))
        packet.Add(CByte((Not sum) And &HFF))
        PortOut.Write(packet.ToArray, 0, packet.Count)
        PortOut.Flush()
    End Sub

    '----- Firmware loader: frames CODE TRANSACT [PAYLOAD] CHECKSUM, until set and go
    Private Sub RunLoader()
        Dim rows As Integer = 0
        Do
            Dim head() As Byte = ReadBytes(2)
            Dim payload() As Byte
            Select Case head(0)
                Case &H6 : payload = ReadBytes(1)
                Case &H1, &H3 : payload = New Byte() {}
                Case &H2 : payload = ReadBytes(4 + 256)
                Case Else
                    Console.WriteLine("loader: unknown code " & head(0).ToString("X2") & ", back to packets")
                    Return
            End Select
            Dim ck As Byte = ReadBytes(1)(0)
            Dim good As String = If(CByte((head.Sum(Function(x) CInt(x)) + payload.Sum(Function(x) CInt(x))) And &HFF) = ck, "good", "bad")
            Select Case head(0)
                Case &H6 : Console.WriteLine("loader: firm type " & payload(0) & ", transaction " & head(1) & ", checksum " & good)
                Case &H1 : Console.WriteLine("loader: erase, transaction " & head(1) & ", checksum " & good)
                Case &H2
                    rows += 1
                    Console.WriteLine("loader: row at address " & BitConverter.ToInt32(payload, 0) & ", transaction " & head(1) & ", checksum " & good & ", first bytes [" & Hex(payload.Skip(4).Take(8)) & "]")
                Case &H3
                    Console.WriteLine("loader: set and go, transaction " & head(1) & ", checksum " & good & "; " & rows & " rows, " & rows * 256 & " bytes")
                    Return
            End Select
        Loop
    End Sub

End Module
