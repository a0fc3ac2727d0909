' Wraps one shared serial port with fixed 8N1 settings and 100 ms timeouts, and offers open,
' close, discard, read and write calls plus a wait for incoming data. COM_WaitDataReceived records
' how many bytes are expected and blocks for up to 100 ms on a manual-reset event. The
' DataReceived handler sets that event once that many bytes are buffered, and
' COM_WaitDataReceived_Stop sets it to release a waiter early. Open failures are swallowed, so
' callers check COM_IsOpened before writing.
Imports System.IO.Ports
Imports System.Threading

Module Module_COM
    Private WithEvents ComPort As New SerialPort()
    Private COM_WaitHandle As New EventWaitHandle(False, EventResetMode.ManualReset)
    Private ResponseLength As Integer

    ' =======================================================================================
    '   SERIAL PORT COMMANDS
    ' =======================================================================================

    Friend Sub COM_Open(ByVal PortName As String, ByVal BaudRate As Integer)
        ' An empty name falls back to COM1, and a baud rate below 600 is raised to 600.
        If PortName = "" Then
            PortName = "COM1"
        End If
        If BaudRate < 600 Then
            BaudRate = 600
        End If

        ' The port is closed first because SerialPort does not allow PortName to change while it
        ' is open.
        COM_Close()
        'try to open COM port
        ComPort.PortName = PortName
        ComPort.BaudRate = BaudRate
        ComPort.DataBits = 8
        ComPort.Parity = Parity.None
        ComPort.StopBits = StopBits.One
        ' 1 is also the default; Mono's setter throws NotImplementedException, so it is skipped there.
        Try
            ComPort.ReceivedBytesThreshold = 1
        Catch ex As NotImplementedException
        End Try
        ComPort.WriteTimeout = 100
        ComPort.ReadTimeout = 100
        Try
            ' A failed open leaves the port closed with no error shown; COM_IsOpened then returns
            ' False.
            ComPort.Open()
        Catch
        End Try
    End Sub

    Friend Sub COM_Close()
        If ComPort.IsOpen Then
            ComPort.Close()
        End If
    End Sub

    Friend Sub COM_DiscardOutBuffer()
        If ComPort.IsOpen Then
            ComPort.DiscardOutBuffer()
        End If
    End Sub

    Friend Sub COM_DiscardInBuffer()
        If ComPort.IsOpen Then
            ComPort.DiscardInBuffer()
        End If
    End Sub


    Friend Function COM_GetPortNames() As String()
        ' When no ports exist, callers still get a one-element array holding "No ports".
        If SerialPort.GetPortNames().Length = 0 Then
            Dim Ports(0) As String
            Ports(0) = "No ports"
            Return Ports
        Else
            Return SerialPort.GetPortNames()
        End If
    End Function

    Friend Function COM_IsOpened() As Boolean
        Return ComPort.IsOpen
    End Function

    ''' <summary>
    ''' There is no open check here, so SerialPort throws if the port is closed; the firmware
    ''' senders check COM_IsOpened first.
    ''' </summary>
    Friend Sub COM_Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        ComPort.Write(buffer, offset, count)
    End Sub

    Friend Sub COM_Read(ByRef buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        ComPort.Read(buffer, offset, count)
    End Sub


    '----------------------------------------------------------------------------------------
    '   SYNCRONIZED WAIT
    '----------------------------------------------------------------------------------------
    Private Sub comPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles ComPort.DataReceived
        ' DataReceived runs on a secondary thread; any exception, such as from a port closed
        ' meanwhile, is swallowed.
        Try
            If ComPort.BytesToRead >= ResponseLength Then
                COM_WaitHandle.Set()
            End If
        Catch
        End Try
    End Sub

    Friend Sub COM_WaitDataReceived(ByVal len As Integer)
        ResponseLength = len
        ' The reset stops an earlier Set from releasing this wait, and the caller is not told
        ' whether the 100 ms timed out.
        COM_WaitHandle.Reset()
        COM_WaitHandle.WaitOne(100)
    End Sub

    Friend Sub COM_WaitDataReceived_Stop()
        ' Releases any thread blocked in COM_WaitDataReceived before its timeout ends.
        COM_WaitHandle.Set()
    End Sub

    ' =======================================================================================
    ' =======================================================================================

End Module
