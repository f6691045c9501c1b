''' <summary>
''' Drives a line-based device over a serial port: each command takes the Busy flag as a spin lock,
''' reapplies line settings, clears both buffers, writes one CRLF-terminated command and polls for
''' its reply. A reply whose first comma field is the expected keyword yields 成功 and any values, an
''' ERR line yields the code in its third field, and no match within ReturnDelay polls yields 超时错误.
''' While Busy is 0 the receive handler drains stray lines. ALM is raised by a failed open or a port
''' error event and cleared, with Busy, by a successful open.
''' </summary>
Public Class LK3000
    Inherits System.IO.Ports.SerialPort
    ''' <summary>
    ''' Spin lock shared by the command methods and the receive handler: 1 while a command owns the
    ''' port, 0 otherwise; the commands take and release it only through Interlocked.Exchange.
    ''' </summary>
    Public Busy As Integer
    Public ALM As Boolean
    ''' <summary>
    ''' Number of poll rounds, each ending in a sleep of at least 1 ms, that a command waits for its
    ''' reply; with 100 a command gives up after about 100 rounds plus read time.
    ''' </summary>
    Public ReturnDelay As Integer
    ''' <summary>
    ''' Com is the port number, so 3 gives the name COM3; the port is not opened here.
    ''' </summary>
    Sub New(Com As Integer)
        MyBase.New()
        Me.ReturnDelay = 100
        Me.PortName = "COM" & Com
        AddHandler Me.DataReceived, AddressOf MyDataReceived
        AddHandler Me.ErrorReceived, AddressOf MyErrorReceived
    End Sub
    ''' <summary>
    ''' An already open port is closed and reopened, so calling this twice is allowed; on failure it
    ''' returns False and sets ALM instead of throwing.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        Try
            If Me.IsOpen Then
                Me.Close()
            End If
            Me.Open()
            ' Clears a Busy flag left set by an earlier command, so the next command does not
            ' spin.
            System.Threading.Interlocked.Exchange(Me.Busy, 0)
            ALM = False
            Return True
        Catch ex As Exception
            ALM = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any exception from closing is swallowed, so this does not throw.
    ''' </summary>
    Public Sub SerialPort_Close()
        Try
            If Me.IsOpen Then Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An error event only raises ALM; the next successful SerialPort_Open clears it.
    ''' </summary>
    Private Sub MyErrorReceived()
        ALM = True
    End Sub

    Private Sub MyDataReceived()
        Try
            ' A line that comes while no command polls is dropped; a command reads its own reply.
            If Me.Busy = 0 AndAlso Me.BytesToRead > 0 Then
                Me.ReadLine()
            End If
        Catch ex As System.TimeoutException
        End Try
    End Sub

    Public ReceivedData As String
    Public Enum ErrType
        成功 = 100
        命令错误 = 0
        状态错误 = 1
        命令长度错误 = 20
        参数记数错误 = 21
        无效参数错误 = 22
        报错 = 77
        超时错误 = 88
        其他错误 = 99
    End Enum

    ''' <summary>
    ''' 输出1和2的值
    ''' </summary>
    ''' <param name="Out1"></param>
    ''' <param name="Out2"></param>
    ''' <returns></returns>
    Public Function Read_Value(ByRef Out1 As Double, ByRef Out2 As Double) As ErrType
        Dim S() As String
        ' While PLCRun is False this returns 命令错误 (0) without touching the port.
        If PlcMemory.PLCRun = False Then Return ErrType.命令错误
        Try
            ' Spins in 1 ms steps until this call swaps Busy from 0 to 1; the Finally block below
            ' puts it back to 0 on every exit path.
            While (System.Threading.Interlocked.Exchange(Me.Busy, 1) <> 0)
                System.Threading.Thread.Sleep(1)
            End While
            Me.BaudRate = 115200
            Me.DataBits = 8
            Me.Parity = IO.Ports.Parity.Even
            Me.StopBits = IO.Ports.StopBits.One
            Me.ReceivedData = ""
            ' Dropping stale bytes means the first reply line read belongs to this command.
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write("GETM,2" & vbCrLf)
            For i As Integer = 0 To Me.ReturnDelay - 1
                If Me.BytesToRead > 0 Then
                    ReceivedData = Me.ReadLine()
                    ' ReadLine stops at the default newline LF, leaving the CR of the CRLF reply,
                    ' which is cut here; an empty line makes Remove throw, which ends as 报错.
                    ReceivedData = ReceivedData.Remove(ReceivedData.Length - 1, 1)
                    ' For example GETM,1.25,-0.5 gives S = {GETM, 1.25, -0.5}, so Out1 = 1.25 and
                    ' Out2 = -0.5; a line with any other first field is skipped and polling goes
                    ' on.
                    S = ReceivedData.Split(",")
                    Select Case S(0)
                        Case "GETM"
                            Out1 = CDbl(S(1))
                            Out2 = CDbl(S(2))
                            Return ErrType.成功
                        Case "ERR"
                            ' The third field is the device's error number cast to ErrType, so
                            ' ERR,x,22 gives 无效参数错误; a number not in the enum is returned as its
                            ' raw value.
                            Return CType(CInt(S(2)), LK3000.ErrType)
                    End Select
                End If
                System.Threading.Thread.Sleep(1)
            Next
            Return ErrType.超时错误
        Catch ex As Exception
            ' Parse or port failures, such as a reply with too few fields or a closed port, end
            ' here.
            Return ErrType.报错
        Finally
            System.Threading.Interlocked.Exchange(Me.Busy, 0)
        End Try
    End Function

    ''' <summary>
    ''' 输出1的值
    ''' </summary>
    ''' <param name="Out1"></param>
    ''' <returns></returns>
    Public Function Read_Value(ByRef Out1 As Double) As ErrType
        Dim S() As String
        If PlcMemory.PLCRun = False Then Return ErrType.命令错误
        Try
            While (System.Threading.Interlocked.Exchange(Me.Busy, 1) <> 0)
                System.Threading.Thread.Sleep(1)
            End While
            Me.BaudRate = 115200
            Me.DataBits = 8
            Me.Parity = IO.Ports.Parity.Even
            Me.StopBits = IO.Ports.StopBits.One
            Me.ReceivedData = ""
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            ' Same exchange as the two-output overload, but it asks with GETM,0 and reads only the
            ' second field.
            Me.Write("GETM,0" & vbCrLf)
            For i As Integer = 0 To Me.ReturnDelay - 1
                If Me.BytesToRead > 0 Then
                    ReceivedData = Me.ReadLine()
                    ReceivedData = ReceivedData.Remove(ReceivedData.Length - 1, 1)
                    S = ReceivedData.Split(",")
                    Select Case S(0)
                        Case "GETM"
                            Out1 = CDbl(S(1))
                            Return ErrType.成功
                        Case "ERR"
                            Return CType(CInt(S(2)), LK3000.ErrType)
                    End Select
                End If
                System.Threading.Thread.Sleep(1)
            Next
            Return ErrType.超时错误
        Catch ex As Exception
            Return ErrType.报错
        Finally
            System.Threading.Interlocked.Exchange(Me.Busy, 0)
        End Try
    End Function

    ''' <summary>
    ''' 清零
    ''' </summary>
    ''' <param name="No">为真，清零到0位置，如果为假，清零到差值位置。</param>
    ''' <returns></returns>
    Public Function Zero(No As Boolean) As ErrType
        Dim S() As String
        If PlcMemory.PLCRun = False Then Return ErrType.命令错误
        Try
            While (System.Threading.Interlocked.Exchange(Me.Busy, 1) <> 0)
                System.Threading.Thread.Sleep(1)
            End While
            Me.BaudRate = 115200
            Me.DataBits = 8
            Me.Parity = IO.Ports.Parity.Even
            Me.StopBits = IO.Ports.StopBits.One
            Me.ReceivedData = ""
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            ' True sends ZERO,0 and waits for ZEROM; False sends ZERO,1 and waits for ZEROD; ERR
            ' replies and timeouts are handled as in Read_Value.
            If No = True Then
                Me.Write("ZERO,0" & vbCrLf)
                For i As Integer = 0 To Me.ReturnDelay - 1
                    If Me.BytesToRead > 0 Then
                        ReceivedData = Me.ReadLine()
                        ReceivedData = ReceivedData.Remove(ReceivedData.Length - 1, 1)
                        S = ReceivedData.Split(",")
                        Select Case S(0)
                            Case "ZEROM"
                                Return ErrType.成功
                            Case "ERR"
                                Return CType(CInt(S(2)), LK3000.ErrType)
                        End Select
                    End If
                    System.Threading.Thread.Sleep(1)
                Next
            Else
                Me.Write("ZERO,1" & vbCrLf)
                For i As Integer = 0 To Me.ReturnDelay - 1
                    If Me.BytesToRead > 0 Then
                        ReceivedData = Me.ReadLine()
                        ReceivedData = ReceivedData.Remove(ReceivedData.Length - 1, 1)
                        S = ReceivedData.Split(",")
                        Select Case S(0)
                            Case "ZEROD"
                                Return ErrType.成功
                            Case "ERR"
                                Return CType(CInt(S(2)), LK3000.ErrType)
                        End Select
                    End If
                    System.Threading.Thread.Sleep(1)
                Next
            End If
            Return ErrType.超时错误
        Catch ex As Exception
            Return ErrType.报错
        Finally
            System.Threading.Interlocked.Exchange(Me.Busy, 0)
        End Try
    End Function
End Class
