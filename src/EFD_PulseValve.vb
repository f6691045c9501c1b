' Drives a dispensing valve controller over a serial port using a line-based text protocol. Each
' public command method builds an ASCII command, writes it, and polls a reply buffer that the
' DataReceived handler fills, until the reply passes the marker checks in CRC_Return. The Busy
' integer is taken with Interlocked.Exchange and released in each Finally, so one command runs per
' instance; all commands share Ack_Str and the stopwatch St. Each command makes RepeatCount + 1
' attempts using the shared Delay and ReturnDelay timings, stores parsed or confirmed values in
' public fields or a ByRef argument, and records its duration in RunTime. SerialPort_Open must
' succeed first, because every command returns False at once on a closed port.
Imports System.IO.Ports
Imports System.Threading
''' <summary>
''' EFD_PulseValve
''' </summary>
Public Class EFD_PulseValve
    Inherits SerialPort

    ''' <summary>
    ''' Leaves PortName at the SerialPort default, so the caller must set it before SerialPort_Open.
    ''' The line settings match the other constructor: 115200 baud, 8 data bits, no parity, one stop
    ''' bit.
    ''' </summary>
    Public Sub New()
        BaudRate = 115200
        DataBits = 8
        Parity = Parity.None
        StopBits = StopBits.One
        ' The handlers take no parameters; Visual Basic's relaxed delegate conversion lets them
        ' attach to events whose handlers normally take sender and event arguments.
        AddHandler DataReceived, AddressOf MyDataReceived
        AddHandler ErrorReceived, AddressOf MyErrorReceived
    End Sub
    ''' <summary>
    ''' Builds the port name from the number, so 3 gives "Com3".
    ''' </summary>
    Public Sub New(COM As Integer)
        PortName = "Com" & COM
        BaudRate = 115200
        DataBits = 8
        Parity = Parity.None
        StopBits = StopBits.One
        AddHandler DataReceived, AddressOf MyDataReceived
        AddHandler ErrorReceived, AddressOf MyErrorReceived
    End Sub
    ''' <summary>
    ''' 串口通讯接收数据事件
    ''' </summary>
    Private Sub MyDataReceived()

        ' Runs on the thread the SerialPort uses for its events and appends to Ack_Str while a
        ' command method polls it from the caller's thread. Chunks are appended, so one reply may
        ' arrive over several calls.
        Try
            Dim Length As Integer

            If BytesToRead > 0 Then
                ' BytesToRead is read once into Length so the buffer size and the Read count agree
                ' even if more bytes arrive meanwhile; those later bytes raise another event.
                Length = BytesToRead
                Dim Data_Byte(Length - 1) As Byte
                Read(Data_Byte, 0, Length)

                For i As Integer = 0 To Data_Byte.Length - 1
                    ' Each byte becomes one character through Chr, and the reply text grows by
                    ' concatenation.
                    Ack_Str = Ack_Str & Chr(Data_Byte(i))
                Next i

            End If
        Catch ex As Exception
            ' On any read failure the partial reply is dropped, so the polling method finds no
            ' markers and keeps waiting or moves on to the next attempt.
            Ack_Str = ""
        End Try
    End Sub
    ''' <summary>
    ''' 串口通讯接收错误事件
    ''' </summary>
    Private Sub MyErrorReceived()
        ' Only sets the ALM flag; it is cleared by the next successful open or successful command.
        ALM = True
    End Sub

    ''' <summary>
    ''' 打开串口并初始化
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        ' Closing first lets this method be called again to reset a port that is already open.
        Try
            If (Me.IsOpen) Then
                Me.Close()
            End If
            Me.Open()
            ' Clears Busy so the command methods can run after reopening even if it was left at 1.
            Interlocked.Exchange(Busy, 0)
            ALM = False
            Return True
        Catch ex As Exception
            ' A failed open returns False with ALM set instead of throwing.
            ALM = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 关闭串口
    ''' </summary>
    Public Sub SerialPort_Close()
        ' Errors on close are swallowed, so the caller gets no signal about whether the port
        ' actually closed.
        Try
            If Me.IsOpen Then
                Me.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 返回数据CRC检测
    ''' </summary>
    ''' <param name="Data">tx</param>
    ''' <returns></returns>
    Private Function CRC_Return(ByRef Data As String) As Boolean
        ' The checks run on Ack_Str as received so far, so a reply still arriving fails them and
        ' the caller polls again after a millisecond.
        Try
            ' Any "ERR" anywhere in the buffer rejects the reply, even if the other markers are
            ' present.
            If Ack_Str.Contains("ERR") Then : Return False
            End If
            If Not Ack_Str.Contains("IO>") Then : Return False
            End If
            If Not Ack_Str.Contains(vbCrLf) Then : Return False
            End If
            ' Strips the first two characters and the last four. For a 20-character reply, Data is
            ' the 14 characters at indexes 2 to 15. A valid reply shorter than six characters
            ' passes with an empty Data.
            If Ack_Str.Length >= 6 Then
                Data = Ack_Str.Substring(2, Ack_Str.Length - 6)
            Else
                Data = ""
            End If
            Return True
        Catch ex As Exception
            ' Any exception counts as an invalid reply.
            Return False
        End Try
    End Function
#Region "通讯数据参数"

    ''' <summary>
    ''' Wait in milliseconds between writing a command and the first reply check.
    ''' </summary>
    Public Shared Property Delay As Integer = 2
    ''' <summary>
    ''' Number of one-millisecond polls per attempt, so the default 500 waits at least about half a
    ''' second before the command is sent again.
    ''' </summary>
    Public Shared Property ReturnDelay As Integer = 500
    ''' <summary>
    ''' Counts retries, not attempts: the command loops run from 0 to RepeatCount, so the default 1
    ''' gives two attempts. These three settings are Shared, so changing one affects every instance.
    ''' </summary>
    Public Shared Property RepeatCount As UInt16 = 1
    ''' <summary>
    ''' Reply buffer written by MyDataReceived and read by CRC_Return; each attempt clears it before
    ''' writing its command.
    ''' </summary>
    Private Ack_Str As String
    ''' <summary>
    ''' Times one command: it is reset and started after Busy is taken, and read into RunTime in
    ''' each Finally.
    ''' </summary>
    Private ReadOnly St As New Stopwatch
    ''' <summary>
    ''' Zero when free and one while a command runs. Commands take it by swapping in 1 in a spin
    ''' loop that sleeps 1 ms between tries.
    ''' </summary>
    Public Busy As Integer
    ''' <summary>
    ''' Set True when all attempts fail, a reply is rejected by a value check, the open fails or the
    ''' port reports an error. Cleared by each successful command or open.
    ''' </summary>
    Public ALM As Boolean
    ''' <summary>
    ''' Milliseconds taken by the last command, including its retries and polling waits.
    ''' </summary>
    Public RunTime As Long
#End Region

    ''' <summary>
    ''' 一站式初始化
    ''' </summary>
    ''' <returns></returns>
    Public Function Init() As Boolean
        ' Heater status is queried only after the valve query returns True.
        If Not ReadyValveStatus() Then
            Return False
        End If
        If Not ReadyHeaterStatus() Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Mode and the fields below hold the last values read from or confirmed by the controller.
    ''' They change only after a reply passes CRC_Return, never when a command is merely sent.
    ''' </summary>
    Public Mode As ModeType


    Public HeaterStatus As HeaterStatusType

    ''' <summary>
    ''' TemperatureSV is parsed from the SET TEMP line and also stored by SetHeaterTem; Temperature
    ''' and StackTemperature come from the CURRENT TEMP and MANIFOLD TEMP lines.
    ''' </summary>
    Public TemperatureSV As Double
    Public Temperature As Double

    Public StackTemperature As Double

    Public DispenseCount As UInt16

    ''' <summary>
    ''' ReadyValveStatus derives OFF_Time and Frequency from Cycle and ON_Time when it parses the
    ''' CYCLE line; SetOFF_Time stores its own value directly.
    ''' </summary>
    Public ON_Time As Double
    Public OFF_Time As Double
    Public Cycle As Double
    Public Frequency As Double
    Public PowerON As Boolean

    Public OpenRamp As Double
    Public CloseRamp As Double

    ''' <summary>
    ''' OpenNum and CloseNum are parsed from the single character at index 15 of their reply lines,
    ''' so they hold 0 to 9.
    ''' </summary>
    Public OpenNum As UInt16
    Public CloseNum As UInt16
    Public Stroke As UInt16
    Public CloseVoltage As UInt16
    Public ShotsCount As UInt32
    Public ValveON As Boolean
    Public Alarm As String

    ''' <summary>
    ''' 阀状态读取
    ''' </summary>
    ''' <returns></returns>
    Public Function ReadyValveStatus() As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String
        Dim ack() As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            ' Spins until this call swaps 1 into Busy while it held 0; the Finally writes 0 back.
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' WriteLine appends the port's NewLine after the CR LF already in the string.
            Var_WRITE = "SETUP" & vbCrLf

            For i As Integer = 0 To RepeatCount


                ' Clearing both buffers and Ack_Str before each write keeps a late reply from an
                ' earlier attempt from being parsed as this attempt's reply.
                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)


                Threading.Thread.Sleep(Delay)

                ' Polls until CRC_Return accepts the buffer. The first accepted reply ends polling
                ' whether or not it held the SHOTS COUNT line.
                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' Return_Str has already lost its first two and last four characters in
                        ' CRC_Return; it is split into lines on CR LF here.
                        ack = Split(Return_Str, vbCrLf)

                        For k As Integer = 0 To ack.Length - 1

                            ' Select Case True runs only the first case whose test is True, so
                            ' each line updates at most one field and the order of the cases
                            ' matters.
                            Select Case True
                                Case ack(k).Contains("PWR") And ack(k).Contains("1")
                                    PowerON = True
                                Case ack(k).Contains("PWR") And ack(k).Contains("0")
                                    PowerON = False
                                Case ack(k).Contains("TIMED")
                                    Mode = ModeType.Timed
                                Case ack(k).Contains("PURGE")
                                    Mode = ModeType.Purege
                                Case ack(k).Contains("CONTINUOS")
                                    Mode = ModeType.Continuous
                                Case ack(k).Contains("CLOSE NUMBER")
                                    ' Substring reads at fixed offsets from the start of the line.
                                    ' A shorter or differently spaced line throws, and the Catch
                                    ' returns False without setting ALM.
                                    CloseNum = UInt16.Parse(ack(k).Substring(15, 1))
                                Case ack(k).Contains("OPEN NUMNBER")
                                    OpenNum = UInt16.Parse(ack(k).Substring(15, 1))
                                Case ack(k).Contains("ON : ")
                                    ' Seven characters from index 7 are parsed as a number.
                                    ' Double.Parse uses the current culture, so the decimal
                                    ' separator in the reply must match it.
                                    ON_Time = Double.Parse(ack(k).Substring(7, 7))
                                Case ack(k).Contains("CYCLE : ")
                                    Cycle = Double.Parse(ack(k).Substring(7, 7))
                                    ' Uses the ON_Time parsed earlier in this reply, or the
                                    ' previous value if the ON line comes after the CYCLE line.
                                    OFF_Time = Cycle - ON_Time
                                    ' Truncates to one decimal. For Cycle 3, 1000 / 3 * 10 is
                                    ' 3333.3, Int gives 3333, and Frequency is 333.3.
                                    Frequency = Int(1000 / Cycle * 10) / 10
                                Case ack(k).Contains("DISPENSE COUNT")
                                    ' DispenseCount and Stroke are read from four characters and
                                    ' CloseVoltage from three, so only digits within those widths
                                    ' are parsed.
                                    DispenseCount = UInt16.Parse(ack(k).Substring(7, 4))

                                Case ack(k).Contains("STROKE")
                                    Stroke = UInt16.Parse(ack(k).Substring(15, 4))

                                Case ack(k).Contains("CLOSE RAMP TIME")
                                    CloseRamp = Double.Parse(ack(k).Substring(15, 7))

                                Case ack(k).Contains("OPEN RAMP TIME")
                                    OpenRamp = Double.Parse(ack(k).Substring(15, 7))
                                Case ack(k).Contains("CLOSE VOLTAGE")
                                    CloseVoltage = UInt16.Parse(ack(k).Substring(15, 3))
                                Case ack(k).Contains("SHOTS COUNT")
                                    ' SHOTS COUNT is the only line that marks the read as
                                    ' complete. Without it the attempt counts as failed, even
                                    ' though fields from other lines have already been
                                    ' overwritten.
                                    Status = True
                                    ShotsCount = UInt32.Parse(ack(k).Substring(15, 10))
                            End Select
                        Next k
                        Exit For
                    End If
                    Threading.Thread.Sleep(1)
                Next j

                ' Success on any attempt returns at once. A failed attempt before the last loops
                ' back to resend the command.
                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True

E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            ' Runs on every exit, including the Return statements inside the loop, so Busy is
            ' written back and RunTime updated however the call ends.
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    ''' <summary>
    ''' 加热状态读取
    ''' </summary>
    ''' <returns></returns>
    Public Function ReadyHeaterStatus() As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String
        Dim ack() As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Uses the same request, poll and retry pattern as ReadyValveStatus; only the command
            ' and the parsed lines differ.
            Var_WRITE = "HEATERSTATUS" & vbCrLf

            For i As Integer = 0 To RepeatCount


                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)
                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ack = Split(Return_Str, vbCrLf)

                        For k As Integer = 0 To ack.Length - 1

                            ' "OFF" contains no "ON", so the two HEATER cases cannot both match a
                            ' line.
                            Select Case True
                                Case ack(k).Contains("HEATER") And ack(k).Contains("ON")
                                    HeaterStatus = HeaterStatusType.使能
                                Case ack(k).Contains("HEATER") And ack(k).Contains("OFF")
                                    HeaterStatus = HeaterStatusType.无效
                                Case ack(k).Contains("SET TEMP : ")
                                    ' The temperatures are read as five characters at the fixed
                                    ' offsets 6 and 8, so the reply layout must not shift.
                                    TemperatureSV = Double.Parse(ack(k).Substring(6, 5))
                                Case ack(k).Contains("CURRENT TEMP : ")
                                    Temperature = Double.Parse(ack(k).Substring(6, 5))
                                Case ack(k).Contains("MANIFOLD TEMP")
                                    ' MANIFOLD TEMP plays the role that SHOTS COUNT plays for the
                                    ' valve: without it the attempt fails.
                                    Status = True
                                    StackTemperature = Double.Parse(ack(k).Substring(8, 5))
                            End Select
                        Next k
                        Exit For
                    End If
                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True

E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function

    ''' <summary>
    ''' Sends ERR? and passes the stripped reply text back through the Alarm argument without
    ''' parsing it. The Alarm field is not updated, because the parameter of the same name hides it.
    ''' </summary>
    Public Function ReadyAlarm(ByRef Alarm As String) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            Var_WRITE = "ERR?" & vbCrLf

            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    ' CRC_Return rejects any buffer containing "ERR", so an accepted reply must
                    ' not include that text.
                    If CRC_Return(Return_Str) Then
                        Alarm = Return_Str
                        Status = True
                        Exit For
                    End If
                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If
            Next i
            ALM = False
            Return True

E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    ''' <summary>
    ''' The number of each member is the digit sent in the SetMode command.
    ''' </summary>
    Public Enum ModeType As UInt16
        Timed = 1
        Purege = 2
        Continuous = 3
    End Enum
    Public Function SetMode(Value As ModeType) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' CUInt turns the enum into its number, so ModeType.Purege sends "2 MODE".
            Var_WRITE = CStr(CUInt(Value)) & " MODE" & vbCrLf

            For i As Integer = 0 To RepeatCount


                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' Mode is taken from the name in the reply, not from Value. A reply naming
                        ' no mode leaves Status False, and the command is sent again.
                        Select Case True

                            Case Return_Str.Contains("TIMED")
                                Status = True
                                Mode = ModeType.Timed

                            Case Return_Str.Contains("PURGE")
                                Status = True
                                Mode = ModeType.Purege

                            Case Return_Str.Contains("CONTINUOS")
                                Status = True
                                Mode = ModeType.Continuous

                        End Select
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetDispenseCount(Value As UInt16) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' String.Format treats CStr(Value) as the format string, so the text sent is the plain
            ' decimal form of Value with no suffix; for example, 25 is sent as "25".
            Var_WRITE = String.Format(CStr(Value), "00.00") & vbCrLf

            For i As Integer = 0 To RepeatCount


                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' The check is a substring match, so the value's digits appearing anywhere
                        ' in the reply are enough. A reply without them ends the call at E2
                        ' without another attempt.
                        If Return_Str.Contains(String.Format(CStr(Value), "00.00")) Then
                            DispenseCount = Value
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
' Reached only through GoTo when a reply fails the value check. Sets ALM and skips any remaining
' attempts.
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetON_Time(Value As Double) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Builds the whole part in two digits, then ".", then the hundredths in two digits. For
            ' example, 1.05 is sent as "01.05ON".
            Var_WRITE = Strings.Format((Int(Value)), "00") & "." & Strings.Format(((Value - Int(Value)) * 100), "00") & "ON" & vbCrLf


            For i As Integer = 0 To RepeatCount


                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    ' Any reply that passes CRC_Return confirms the time; its content is not
                    ' compared with Value.
                    If CRC_Return(Return_Str) Then

                        ON_Time = Value
                        Status = True
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetOFF_Time(Value As Double) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Same encoding as SetON_Time with an OFF suffix. For example, 0.5 is sent as
            ' "00.50OFF".
            Var_WRITE = Strings.Format((Int(Value)), "00") & "." & Strings.Format(((Value - Int(Value)) * 100), "00") & "OFF" & vbCrLf

            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' Sets only OFF_Time; Cycle and Frequency keep the values last read by
                        ' ReadyValveStatus.
                        OFF_Time = Value
                        Status = True
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function ValveON_OFF(Value As Boolean) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' CInt(True) is -1 in Visual Basic, so Math.Abs maps True to "1POWER" and False to
            ' "0POWER".
            Var_WRITE = Math.Abs(CInt(Value)) & "POWER" & vbCrLf

            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' "ON" is tested first, so any reply containing "ON" must match Value =
                        ' True. A reply with neither "ON" nor "OFF" goes to E2.
                        Select Case True

                            Case Return_Str.Contains("ON")
                                If Value = False Then : GoTo E2
                                End If

                                Status = True

                            Case Return_Str.Contains("OFF")

                                If Value Then : GoTo E2
                                End If
                                Status = True
                            Case Else
                                GoTo E2
                        End Select
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
' Reached when the reply reports the opposite state or no state. Sets ALM and returns without
' another attempt.
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function ValvePowerON_OFF(Value As Boolean) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Same encoding as ValveON_OFF with a PWR suffix, so True sends "1PWR".
            Var_WRITE = Math.Abs(CInt(Value)) & "PWR" & vbCrLf

            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        ' Same state check as ValveON_OFF. PowerON is not updated here; only
                        ' ReadyValveStatus sets it.
                        Select Case True

                            Case Return_Str.Contains("ON")
                                If Value = False Then : GoTo E2
                                End If

                                Status = True

                            Case Return_Str.Contains("OFF")

                                If Value Then : GoTo E2
                                End If
                                Status = True
                            Case Else
                                GoTo E2
                        End Select
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    ''' <summary>
    ''' The number of each member is the digit sent in the SetHeaterMode command.
    ''' </summary>
    Public Enum HeaterStatusType As UInt16
        无效 = 0
        使能 = 1
        读取 = 2
    End Enum
    Public Function SetHeaterMode(Value As HeaterStatusType) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' For example, HeaterStatusType.使能 sends "1HEATER".
            Var_WRITE = CStr(CUInt(Value)) & "HEATER" & vbCrLf

            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then

                        Select Case True
                            ' "OFF" is tested before "ON". A reply containing neither leaves
                            ' Status False, and the command is sent again.
                            Case Return_Str.Contains("OFF")
                                Status = True
                                HeaterStatus = HeaterStatusType.无效
                            Case Return_Str.Contains("ON")
                                Status = True
                                HeaterStatus = HeaterStatusType.使能
                        End Select
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If
            Next i
            ALM = False
            Return True
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetHeaterTem(Value As Double) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Builds the whole part in two digits, then ".", then the tenths. For example, 40.3 is sent
            ' as "40.3C". The echo must contain "40.3", or the call ends at once with ALM set.
            Var_WRITE = Strings.Format((Int(Value)), "00") & "." & Strings.Format(((Value - Int(Value)) * 10), "0") & "C" & vbCrLf
            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then


                        If Return_Str.Contains(Strings.Format((Int(Value)), "00") & "." & Strings.Format(((Value - Int(Value)) * 10), "0")) Then
                            ' TemperatureSV keeps the full Value, while the command carries only
                            ' one decimal.
                            TemperatureSV = Value
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetStroke(Value As UInt16) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' As in SetDispenseCount, the "0000" argument adds no padding, so 300 is sent as
            ' "300PQ".
            Var_WRITE = String.Format(CStr(Value), "0000") & "PQ" & vbCrLf
            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then


                        ' Substring match on the plain digits, as in SetDispenseCount. A mismatch
                        ' ends the call at E2 with ALM set.
                        If Return_Str.Contains(String.Format(CStr(Value), "0000")) Then
                            Stroke = Value
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetCloseVoltage(Value As UInt16) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' For example, 24 is sent as "24CV"; the reply must contain "24" or the call ends at
            ' E2.
            Var_WRITE = String.Format(CStr(Value), "0000") & "CV" & vbCrLf
            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then


                        If Return_Str.Contains(String.Format(CStr(Value), "0000")) Then
                            CloseVoltage = Value
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetOpenRamp(Value As UInt16) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' The value is sent as plain digits with a US suffix, such as "1500US".
            Var_WRITE = String.Format(CStr(Value), "00.00") & "US" & vbCrLf
            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then


                        If Return_Str.Contains(String.Format(CStr(Value), "00.00")) Then
                            ' The cached ramp is Value divided by 1000, so 1500 is stored as 1.5.
                            OpenRamp = Value / 1000
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function
    Public Function SetCloseRamp(Value As UInt16) As Boolean
        Dim Status As Boolean
        Dim Return_Str As String = ""
        Dim Var_WRITE As String

        Try
            If (Not Me.IsOpen()) Then : GoTo E1 : End If
            Do While (Interlocked.Exchange(Busy, 1) <> 0)
                Threading.Thread.Sleep(1)
            Loop

            St.Reset()
            St.Start()

            ' Same as SetOpenRamp with a UP suffix. The confirmed value is also stored divided by
            ' 1000, here in CloseRamp.
            Var_WRITE = String.Format(CStr(Value), "00.00") & "UP" & vbCrLf
            For i As Integer = 0 To RepeatCount

                Me.DiscardInBuffer()
                Ack_Str = ""
                Me.DiscardOutBuffer()
                Me.WriteLine(Var_WRITE)

                Threading.Thread.Sleep(Delay)

                For j As Integer = 0 To ReturnDelay - 1

                    If CRC_Return(Return_Str) Then


                        If Return_Str.Contains(String.Format(CStr(Value), "00.00")) Then
                            CloseRamp = Value / 1000
                            Status = True
                        Else
                            GoTo E2
                        End If
                        Exit For
                    End If

                    Threading.Thread.Sleep(1)
                Next j

                If Status Then
                    ALM = False
                    Return True
                Else
                    If i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                End If

            Next i
            ALM = False
            Return True
E2:         ALM = True
            Return False
E1:
            Return False
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try

    End Function

End Class
