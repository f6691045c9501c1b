' Talks to a serial device with a short request/reply protocol. GetData and SetData build a frame
' tagged with a Command_FUN code, CRC appends an XOR checksum and a 0x23 terminator, and the frame
' is written to the port. Replies arrive on the DataReceived event, where MyDataReceived copies
' exactly nine pending bytes into Ack_Byte. The sender then polls a CRC_Return overload against
' that buffer every millisecond until the frame checks out or ReturnDelay polls pass. Busy
' serializes callers, ALM records the last failure, and the shared Simulation flag lets open,
' close, read and write succeed without touching the port.
Imports System.Threading

Public Class ScaleSerialPort
    Inherits System.IO.Ports.SerialPort
    ''' <summary>
    ''' 0 when free and 1 while an exchange owns the port and Ack_Byte. GetData and SetData take it
    ''' with an Interlocked.Exchange spin and release it in their Finally blocks, and
    ''' SerialPort_Open resets it.
    ''' </summary>
    Public Busy As Integer '执行中
    ''' <summary>
    ''' Set on port errors, open failures, exceptions and reply timeouts; cleared by a successful
    ''' open or exchange.
    ''' </summary>
    Public ALM As Boolean   '报警
    Public Shared Property Interval As Integer = 100   '间隔时间
    Public Shared Property Count As Int16   '数量
    ''' <summary>
    ''' Number of 1 ms polls an exchange waits for a valid reply before raising ALM, shared by every
    ''' instance; Thread.Sleep(1) can sleep longer, so the real wait can exceed ReturnDelay
    ''' milliseconds.
    ''' </summary>
    Public Shared Property ReturnDelay As Integer = 100   '返回时间
    Public Shared Property RepeatCount As UInt16 = 1   '重发次数
    Public Shared Property Buffer As Integer = 5
    ''' <summary>
    ''' Members are numbered 0 through 22 in order, and the value is sent as the third frame byte;
    ''' for example 第1点设定值 is 14 (0x0E).
    ''' </summary>
    Public Enum Command_FUN As Byte
        AD码 = &H0
        测量值
        设备地址
        零点值
        校准点数
        第1点AD码
        第2点AD码
        第3点AD码
        第4点AD码
        第5点AD码
        第6点AD码
        第7点AD码
        第8点AD码
        第9点AD码
        第1点设定值
        第2点设定值
        第3点设定值
        第4点设定值
        第5点设定值
        第6点设定值
        第7点设定值
        第8点设定值
        第9点设定值
    End Enum
    ''' <summary>
    ''' Defaults to COM1 at 9600 baud, 8 data bits, no parity and one stop bit; the handlers are
    ''' wired here, so every instance receives replies with no further setup.
    ''' </summary>
    Public Sub New()
        '初始端口
        PortName = "COM1"
        '初始波特率
        BaudRate = 9600
        '初始数据位
        DataBits = 8
        '初始奇偶校验
        Parity = IO.Ports.Parity.None
        '初始停止位
        StopBits = IO.Ports.StopBits.One
        '接收事件
        AddHandler DataReceived, New IO.Ports.SerialDataReceivedEventHandler(AddressOf MyDataReceived)
        AddHandler ErrorReceived, New IO.Ports.SerialErrorReceivedEventHandler(AddressOf MyErrorReceived)
    End Sub
    ''' <summary>
    ''' Nine-byte reply buffer, written by the receive event on a port thread and read by CRC_Return
    ''' on the caller's thread; its length fixes the only reply size accepted.
    ''' </summary>
    Protected Friend Ack_Byte(8) As Byte    '协议数组9
    Private Sub MyDataReceived()
        Try
            ' A partial reply stays in the driver buffer until a later event sees all nine bytes;
            ' the senders discard the input buffer before each request, so leftover bytes cannot
            ' keep the count away from nine.
            If Me.BytesToRead = Ack_Byte.Length Then
                Me.Read(Ack_Byte, 0, Me.BytesToRead)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub MyErrorReceived()
        ALM = True
    End Sub
    Public Function Init() As Boolean
        Try
            ' With the shared Count at 0, Init fails before the port is opened.
            If Count = 0 Then
                Return False
            End If
            If SerialPort_Open() = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Friend ElapsedTimer As New Stopwatch()
    Public RunTime As Integer       '运行时间
    Public Function SerialPort_Open() As Boolean

        Try
            If Simulation Then
                Return True
            End If
            If Me.IsOpen = True Then
                Me.Close()
            End If
            ' Reopening clears Busy, so a lock left set cannot block the next exchange.
            Interlocked.Exchange(Busy, 0)
            Me.Open()
            ALM = False
            Return True
        Catch ex As Exception
            ALM = True
            Return False
        End Try

    End Function
    Public Sub SerialPort_Close()
        Try
            If Simulation Then
                Exit Sub
            End If
            If Me.IsOpen = True Then
                Me.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Function CRC16(ByRef data As Byte()) As Boolean
        ' Reflected CRC-16 with start value 0xFFFF and polynomial 0xA001, as in Modbus RTU; CRCHi
        ' holds the register's low byte and CRCLo its high byte. The array must end with two spare
        ' bytes: all earlier bytes are covered, the low byte goes to Length-2 and the high byte to
        ' Length-1.
        Dim CRCHi As Byte = &HFF
        Dim CRCLo As Byte = &HFF
        Dim Satus_Bit As Byte
        Dim CRC_Loop As Integer
        Dim CRC_Poly1 As Byte = &H1
        Dim CRC_Poly2 As Byte = &HA0
        Try
            For i As Integer = 0 To data.Length - 3
                CRCHi = CRCHi Xor data(i)
                For CRC_Loop = 0 To 7 Step 1
                    Satus_Bit = CRCLo
                    Dim Hi_Bit As Byte = CRCHi
                    ' Halving both bytes and carrying CRCLo's old bit 0 into bit 7 of CRCHi shifts
                    ' the 16-bit register right one bit; Hi_Bit keeps the bit shifted out, which
                    ' decides whether 0xA001 is XORed in.
                    CRCLo \= 2
                    CRCHi \= 2
                    If (Satus_Bit And CRC_Poly1) = CRC_Poly1 Then
                        CRCHi = CRCHi Or &H80
                    End If
                    If (Hi_Bit And CRC_Poly1) = CRC_Poly1 Then
                        CRCLo = CRCLo Xor CRC_Poly2
                        CRCHi = CRCHi Xor CRC_Poly1
                    End If
                Next
            Next
            data(data.Length - 1) = CRCLo
            data(data.Length - 2) = CRCHi
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function CRC_Return(Ack_Byte As Byte(), ByRef Data As Bit16_Base()) As Boolean
        Try
            Dim CRCHi As Byte = &HFF
            Dim CRCLo As Byte = &HFF
            Dim Satus_Bit As Byte
            Dim CRC_Loop As Integer
            Dim CRC_Poly1 As Byte = &H1
            Dim CRC_Poly2 As Byte = &HA0
            For i As Integer = 0 To Ack_Byte.Length - 3
                CRCHi = CRCHi Xor Ack_Byte(i)
                For CRC_Loop = 0 To 7 Step 1
                    Satus_Bit = CRCLo
                    Dim Hi_Bit As Byte = CRCHi
                    CRCLo \= 2
                    CRCHi \= 2
                    If (Satus_Bit And CRC_Poly1) = CRC_Poly1 Then
                        CRCHi = CRCHi Or &H80
                    End If
                    If (Hi_Bit And CRC_Poly1) = CRC_Poly1 Then
                        CRCLo = CRCLo Xor CRC_Poly2
                        CRCHi = CRCHi Xor CRC_Poly1
                    End If
                Next
            Next
            If Ack_Byte(Ack_Byte.Length - 1) = CRCLo And Ack_Byte(Ack_Byte.Length - 2) = CRCHi Then
                ' On a match, Ack_Byte(2) is a byte count halved into 16-bit words; a count of 4
                ' gives two words from bytes 3-4 and 5-6, with the first byte of each pair going
                ' to By(1).
                Dim Len As Byte = Ack_Byte(2) / 2
                ReDim Data(Len - 1)
                For i As Integer = 0 To Data.Length - 1
                    Data(i).By(1) = Ack_Byte(i * 2 + 3)
                    Data(i).By(0) = Ack_Byte(i * 2 + 4)
                Next
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetData(Fun As Command_FUN, ByRef ReturnData As Integer) As Boolean
        Dim Counter As Integer
        Dim CommandByte(4) As Byte
        Try
            If PlcMemory.PLCRun = False Then
                Return False
            End If
            If Simulation Then
                ReturnData = 0
                Return True
            End If
            If Me.IsOpen Then
                ' Spins until the previous value was 0, that is, until this call is the one that
                ' set Busy to 1.
                While Interlocked.Exchange(Busy, 1) <> 0
                    System.Threading.Thread.Sleep(1)
                End While
                CommandByte(0) = &H3F
                CommandByte(1) = &H1
                CommandByte(2) = Fun
                ' For Fun = AD码 the frame becomes 3F 01 00 3E 23, because 0x3F xor 0x01 xor 0x00 =
                ' 0x3E.
                If (CRC(CommandByte) = False) Then
                    Return False
                End If
                ' An all-zero buffer ends in 0x00 rather than 0x23, so CRC_Return reports no reply
                ' until the handler stores a fresh frame, and the previous exchange's reply cannot
                ' pass.
                Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                Me.DiscardInBuffer()
                Me.DiscardOutBuffer()
                Me.Write(CommandByte, 0, CommandByte.Length)
                Thread.Sleep(5)
                ' CRC_Return returns True while the reply is not yet valid, so the loop keeps
                ' polling; a valid frame ends it with ReturnData filled.
                While CRC_Return(Ack_Byte, ReturnData)
                    Thread.Sleep(1)
                    Counter += 1
                    If Counter = ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                End While
                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            ' Runs on every return path, including timeouts and exceptions.
            Interlocked.Exchange(Busy, 0)
        End Try

    End Function
    Public Function SetData(Fun As Command_FUN, ByRef Data As Integer) As Boolean
        Dim Counter As Integer
        Dim CommandByte(8) As Byte
        Try
            If PlcMemory.PLCRun = False Then
                Return False
            End If
            If Simulation Then      '模拟模式
                Data = 0
                Return True
            End If
            If Me.IsOpen Then
                While Interlocked.Exchange(Busy, 1) <> 0
                    System.Threading.Thread.Sleep(1)
                End While
                ' Hex gives one to eight uppercase digits, with eight for negative values as two's
                ' complement; padding to eight lets Mid split four bytes, most significant first.
                ' For example 300 gives "12C", then "0000012C", then bytes 00 00 01 2C.
                Dim ReturnData As String = Hex(Data)
                If ReturnData.Length < 8 Then
                    For i = ReturnData.Length To 7
                        ReturnData = "0" & ReturnData
                    Next
                End If
                CommandByte(0) = &H3D
                CommandByte(1) = &H1
                CommandByte(2) = Fun
                ' VB's implicit string-to-Byte conversion reads the "&H" text as hexadecimal.
                CommandByte(3) = "&H" & Mid(ReturnData, 1, 2)
                CommandByte(4) = "&H" & Mid(ReturnData, 3, 2)
                CommandByte(5) = "&H" & Mid(ReturnData, 5, 2)
                CommandByte(6) = "&H" & Mid(ReturnData, 7, 2)
                ' For this nine-byte frame the checksum lands in byte 7 and 0x23 in byte 8.
                If (CRC(CommandByte) = False) Then
                    Return False
                End If
                Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                Me.DiscardInBuffer()
                Me.DiscardOutBuffer()
                Me.Write(CommandByte, 0, CommandByte.Length)
                Thread.Sleep(20)
                ' The byte-only overload checks just the checksum and terminator, so Data keeps
                ' the caller's value.
                While CRC_Return(Ack_Byte)
                    Thread.Sleep(1)
                    Counter += 1
                    If Counter = ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                End While
                ALM = False

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Satus_Bit starts at 0 and becomes the XOR of every byte but the last two. When
    ''' PlcMemory.PLCRun is False the command is left untouched and False is returned, which GetData
    ''' and SetData treat as failure.
    ''' </summary>
    Public Shared Function CRC(ByRef command As Byte()) As Boolean
        Dim Satus_Bit As Byte
        If PlcMemory.PLCRun = False Then
            Return False
        End If
        Try
            For i As Integer = 0 To command.Length - 3
                Satus_Bit = Satus_Bit Xor command(i)
            Next
            command(command.Length - 2) = Satus_Bit
            command(command.Length - 1) = &H23
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The return sense is inverted: False means a valid frame was decoded and True means keep
    ''' waiting. Bytes 0-6 are XORed and compared with the second-to-last byte, and the last byte
    ''' must be 0x23.
    ''' </summary>
    Public Shared Function CRC_Return(Ack_Byte As Byte(), ByRef Data As Integer) As Boolean
        If PlcMemory.PLCRun = False Then
            Return False
        End If
        Dim Satus_Bit As Byte
        Dim Str(3) As String
        Try
            For i As Integer = 0 To 6
                Satus_Bit = Satus_Bit Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = Satus_Bit And Ack_Byte(Ack_Byte.Length - 1) = &H23 Then
                ' Bytes 3 to 6 go to TT.By(3) down to TT.By(0); each passes through two-digit hex
                ' text and back unchanged, and Data then takes TT.L.
                For i As Integer = 0 To 3
                    Str(i) = Hex(Ack_Byte(i + 3))
                    If Str(i).Length < 2 Then
                        Str(i) = "0" & Str(i)
                    End If
                Next
                Dim TT As Bit32_Base
                TT.By(3) = "&H" & Str(0)
                TT.By(2) = "&H" & Str(1)
                TT.By(1) = "&H" & Str(2)
                TT.By(0) = "&H" & Str(3)
                Data = TT.L
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Any exception counts as "not yet valid", so the caller keeps polling until its
            ' timeout.
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Same check as the overload above but without decoding; SetData uses it to confirm its write
    ''' reply.
    ''' </summary>
    Public Shared Function CRC_Return(Ack_Byte As Byte()) As Boolean
        If PlcMemory.PLCRun = False Then
            Return False
        End If
        Dim Satus_Bit As Byte
        Try
            For i As Integer = 0 To 6
                Satus_Bit = Satus_Bit Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = Satus_Bit And Ack_Byte(Ack_Byte.Length - 1) = &H23 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Shared across every instance: when set, open and close do nothing, and GetData and SetData
    ''' return True with 0 in their ByRef argument once the PLCRun check has passed.
    ''' </summary>
    Public Shared Property Simulation As Boolean
    Public ZERO As Integer
    Public Weight As Integer
    Public Scale As Double = 1
    Public unit As String
    Public DecimalPlaces As UInt16 = 0
    Public Remarks As String
End Class
