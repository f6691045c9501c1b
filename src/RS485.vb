' Drives one serial port that talks to two kinds of devices in turn. Temperature controllers use
' ':'-prefixed ASCII hex frames with a negated-sum checksum and a CR terminator. Force meters use
' fixed binary frames with an XOR checksum and a 0x23 end byte. Init sizes the per-device arrays
' from DTC_Count and ST03D_Count and opens the port; each transaction then takes the shared Busy
' flag, reconfigures baud, data bits and parity for the target device, sets Choose, writes a
' frame, and polls until the DataReceived handler has filled Ack_Str or Ack_Byte or a retry limit
' runs out. The CRC overloads check replies, CRC_IN and CRC_Return decode them, and ALM records
' the outcome; with Simulation set the port is never touched, reads return 0 and writes report
' success.
Imports System.IO.Ports
Imports System.Threading

Public Class RS485
    Inherits SerialPort
#Region "字段"

#Region "PLC通讯用"
    ''' <summary>
    ''' Each value is sent as the command byte (index 2) of GetData and SetData frames, so
    ''' renumbering a member changes what the meter is asked for.
    ''' </summary>
    Public Enum Command_FUN As Byte  '定义通讯数据
        AD码 = 0
        测量值 = 1
        设备地址 = 2
        零点值 = 3
        校准点数 = 4
        第1点AD码 = 5
        第2点AD码 = 6
        第3点AD码 = 7
        第4点AD码 = 8
        第5点AD码 = 9
        第6点AD码 = 10
        第7点AD码 = 11
        第8点AD码 = 12
        第9点AD码 = 13
        第1点设定值 = 14
        第2点设定值 = 15
        第3点设定值 = 16
        第4点设定值 = 17
        第5点设定值 = 18
        第6点设定值 = 19
        第7点设定值 = 20
        第8点设定值 = 21
        第9点设定值 = 22
    End Enum

    ''' <summary>
    ''' Write_Data_Bit sends the member's 16-bit value as the two data bytes: FF00 for on, 0000 for
    ''' off.
    ''' </summary>
    Enum Bit_OnOff As UInt16 'PLC用
        ToOn = &HFF00
        To_Off = &H0
    End Enum
#End Region


    ''' <summary>
    ''' Register addresses passed to Read_Data and Write_Data; Read_Data splits them into a high
    ''' byte (\ 256) and a low byte (Mod 256), e.g. PV &amp;H1000 gives "10","00" and 温度单位选择
    ''' &amp;H811 gives "08","11".
    ''' </summary>
    Enum Command_Addr As UInt16 '定义通讯数据[地址],枚举用法 设置值用乘以256,取值用除以256
        PV = &H1000
        SV = &H1001

        InPut_Max = &H1002
        InPut_Min = &H1003

        传感器 = &H1004
        控制方式 = &H1005
        输出1控制选择 = &H1006
        第一组控制周期 = &H1007
        第二组控制周期 = &H1008
        PB比例带设定值 = &H1009
        Ti积分设定值 = &H100A
        Td微分设定值 = &H100B
        积分量默认值 = &H100C
        比例控制误差补偿 = &H100D
        双输出时COEF设定 = &H100E
        双输出时Dead_Band设定 = &H100F
        输出1迟滞设定值 = &H1010
        输出2迟滞设定值 = &H1011
        输出1读写 = &H1012
        输出2读写 = &H1013
        模拟输出上限调整 = &H1014
        模拟输出下限调整 = &H1015
        误差补偿 = &H1016

        警报1输出模式 = &H1020
        警报2输出模式 = &H1021
        自动设定通信 = &H1022
        输出2控制选择 = &H1023
        输出1上限报警值 = &H1024
        输出1下限报警值 = &H1025
        输出2上限报警值 = &H1026
        输出2下限报警值 = &H1027

        读写状态 = &H102A
        读取CT电流 = &H102B

        设定正负比例输出 = &H102C
        LED状态 = &H102E
        软件版本 = &H102F
        比例输出上限 = &H1037
        比例输出下限 = &H1038
        读取CT警报状态 = &H1039

        控制执行停止设定 = &H1068
        读写通信地址 = &H1071
        读写通信格式 = &H1072
        读写通信速度 = &H1073
        读写通信位长度 = &H1074
        读写通信校验位 = &H1075
        读写通信停止位 = &H1076
        温度单位选择 = &H811
        读写自动调谐状态 = &H813
        控制执行停止 = &H814
    End Enum

    ''' <summary>
    ''' Values run 0 to 17 with no gap; the explicit &amp;HD on Range0To5V equals the number that
    ''' follows TypePt100 (12).
    ''' </summary>
    Enum 传感器 As UInt16
        TypeK
        TypeJ
        TypeT
        TypeE
        TypeN
        TypeR
        TypeS
        TypeB
        TypeL
        TypeU
        TypeTXK
        TypeJPt100
        TypePt100
        Range0To5V = &HD
        Range0To10V
        Range0To20mA
        Range4To20mA
        Range0To50mA
    End Enum '用显示值
#End Region

    ''' <summary>
    ''' 标识控制器控制状态
    ''' </summary>
    Public Shared Busy As Integer
    ''' <summary>
    ''' Shared alarm flag, so every RS485 instance sees the latest result of any of them. It is set
    ''' by open failures, serial error events, timeouts and exceptions, and cleared by a successful
    ''' open or when a reply arrives in time.
    ''' </summary>
    Public Shared Property ALM As Boolean
    Public InputType As 传感器  '设置一种传感器
    Public Interval As Integer = 100 '定时间隔
    ''' <summary>
    ''' Receive buffer for meter replies; its 9 slots match the byte count MyDataReceived waits for
    ''' and the positions 0 to 8 that CRC_Return reads.
    ''' </summary>
    Public Ack_Byte(8) As Byte '通信收到返回值

    ''' <summary>
    ''' Accumulates controller replies from MyDataReceived; each controller transaction empties it
    ''' before writing and polls it until it ends in CR.
    ''' </summary>
    Protected Friend Ack_Str As String

    Public Shared Property DTC_Panel As Boolean
    Public Shared Property DTC_Panel_Addr As Short = 1 '温控仪设备地址
    Public Shared Property DTC_Count As Short '温控仪数量
    Public Shared Property DTC_BaudRate As Integer = 9600 '温控仪通讯速度
    Public Shared Property ST03D_BaudRate As Integer = 9600 '测力仪速度
    ''' <summary>
    ''' Retry limits for the reply wait loops: the number of 1 ms sleeps, after the first fixed
    ''' sleep, before a controller (DTC) or meter (ST03D) exchange gives up, sets ALM and returns
    ''' False.
    ''' </summary>
    Public Shared Property DTC_ReturnDelay As Integer = 100  '温控仪接收返回信号
    Public Shared Property ST03D_ReturnDelay As Integer = 100  '测力仪接收返回信号
    Public Shared Property Simulation As Boolean '模拟模式

    ''' <summary>
    ''' Set by each transaction before writing, so that MyDataReceived, which runs on the port's
    ''' event thread, knows whether to read a line or a fixed 9-byte block.
    ''' </summary>
    Private Choose As Choose_ '选择485设备
    Enum Choose_ As Byte
        DTC
        ST03D
    End Enum

    Public Shared Property ST03D_Count As Short  '测力仪数量
    Public Shared Property ST03D_buffer As Integer = 5  '取样值 5个周期
    Public ST03D_ZERO() As Integer  '调零
    Public ST03D_Weight() As Integer 'ALM
    ''' <summary>
    ''' Init fills every slot with 1.
    ''' </summary>
    Public ST03D_Scale() As Double '测量比例


#Region "DTC485 通讯"
    ''' <summary>
    ''' Per-controller arrays, one slot per device, sized by Init only when DTC_Count is above zero;
    ''' otherwise they stay Nothing.
    ''' </summary>
    Public PV() As Integer '测量值
    Public SV() As Integer '设定值 Setpoint value
    Public RUN() As Boolean '运行
    Public Out1() As Boolean '输出值
    Public Out2() As Boolean '输出值
    Public ALM1() As Boolean '警报
    Public RX() As Boolean '控制字传递 通信读写状态指示
    Public TX() As Boolean '控制字传递 通信读写状态指示
    Public CT_ALM() As Boolean 'CT警报
    Public CT_Current() As Integer  'CT电流值
    Public ALM_U() As Integer '上限报警值
    Public ALM_D() As Integer '下线报警值
    Public AT() As Boolean ' 自动调谐情况
    Public 补偿值() As Integer
    Public OUT_Value() As Integer '输出数据
    Public OUT_Max() As Integer '输出上限
    Public OUT_Min() As Integer '输出下限
#End Region

    ''' <summary>
    ''' Builds the port name from the COM entry in the SetUp section of App.配置文件, e.g. "3" gives
    ''' "COM3", sizes the arrays, then opens the port; any exception gives False.
    ''' </summary>
    Public Function Init() As Boolean
        Try
            PortName = "COM" & GetINI("SetUp", "COM", "", App.配置文件)

            ' With no devices configured it returns before opening the port, so a False here does
            ' not mean the port failed.
            If DTC_Count = 0 And ST03D_Count = 0 Then '未定义,屏蔽即可
                Return False
            End If

            If DTC_Count > 0 Then
                ReDim PV(DTC_Count - 1), SV(DTC_Count - 1), OUT_Value(DTC_Count - 1), OUT_Max(DTC_Count - 1), OUT_Min(DTC_Count - 1), RUN(DTC_Count - 1), Out1(DTC_Count - 1), Out2(DTC_Count - 1), RX(DTC_Count - 1), TX(DTC_Count - 1), AT(DTC_Count - 1), CT_ALM(DTC_Count - 1), CT_Current(DTC_Count - 1), ALM1(DTC_Count - 1), ALM_U(DTC_Count - 1), ALM_D(DTC_Count - 1), 补偿值(DTC_Count - 1)
            End If

            If ST03D_Count > 0 Then
                ReDim ST03D_ZERO(ST03D_Count - 1), ST03D_Weight(ST03D_Count - 1), ST03D_Scale(ST03D_Count - 1)
                For i = 0 To ST03D_Count - 1
                    ST03D_Scale(i) = 1 '初始权重值
                Next i
            End If

            ' Open failure is passed straight up; SerialPort_Open has already set ALM.
            If SerialPort_Open() = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reopens from scratch: an open port is closed first, and Busy is forced back to 0 so a flag
    ''' left at 1 by an earlier transaction cannot block later ones.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        Try
            If Simulation = True Then
                Return True
            End If
            If Me.IsOpen Then
                Me.Close()
            End If
            Interlocked.Exchange(Busy, 0)

            Me.Open()

            ' ALM here reflects only whether Open succeeded.
            ALM = False

            Return True
        Catch ex As Exception
            ALM = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Close errors are swallowed, and in simulation the port is left alone.
    ''' </summary>
    Public Sub SerialPort_Close()
        Try
            If Simulation = True Then
                Exit Sub
            End If
            If Me.IsOpen Then
                Me.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a controller frame from two-digit hex fields: ':' plus the fields plus a checksum
    ''' (the negated byte sum masked to 8 bits) plus CR. Example: 01 03 10 00 00 02 sums to 0x16,
    ''' and -0x16 And &amp;HFF is 0xEA, giving ":010310000002EA" &amp; vbCr.
    ''' </summary>
    Private Shared Function CRC(ByVal Command() As String) As String 'DTC 生成带校验的指令

        Dim Num As Short
        Dim NumLast As String = ""
        Dim Send As String = ":"
        For i = 0 To Command.Length - 1
            ' Num is Short; six fields of at most 255 sum to 1530, well inside its range.
            Num = Num + CByte("&H" & Command(i))
        Next
        Num = -Num
        For i = 0 To Command.Length - 1
            Send = Send & Command(i)
        Next
        Num = Num And &HFF
        NumLast = Hex(Num)
        ' Pads single-digit results, e.g. 0x0A becomes "0A".
        Do Until NumLast.Length >= 2
            NumLast = "0" & NumLast
        Loop
        Send = Send & NumLast & vbCr
        Return Send
    End Function


#Region "ID"

    ''' <summary>
    ''' The handlers take no parameters; Visual Basic's relaxed delegate conversion still lets them
    ''' attach to the port events.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AddHandler DataReceived, AddressOf MyDataReceived
        AddHandler ErrorReceived, AddressOf MyErrorReceived
    End Sub


    ''' <summary>
    ''' For controllers it appends each ReadLine result to Ack_Str; the polling loops judge
    ''' completion by a CR at the end of that text. For meters it copies data only once exactly 9
    ''' bytes are buffered. Exceptions, such as a ReadLine timeout, are swallowed, so the caller
    ''' simply keeps waiting.
    ''' </summary>
    Private Sub MyDataReceived() '485
        Try
            Select Case Choose
                Case Choose_.DTC
                    Ack_Str += Me.ReadLine '等待回车 \r
                Case Choose_.ST03D
                    If Me.BytesToRead = Ack_Byte.Length Then  '测力仪需要判断接收的量
                        Me.Read(Ack_Byte, 0, Me.BytesToRead)
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Any serial error event raises the shared alarm.
    ''' </summary>
    Private Sub MyErrorReceived()
        ALM = True
    End Sub
#End Region


#Region "DTC"

    ''' <summary>
    ''' Verifies a received controller frame. It must start with ':' and end with CR; the hex pairs
    ''' from position 2 are split out, all but the last are summed, negated and masked to 8 bits,
    ''' and the result must equal the last pair. For an 18-character read reply, (18-4)\2 = 7 gives
    ''' 8 pairs: address, function, count, four data bytes and checksum. Any exception, such as a
    ''' string too short for the array, yields False.
    ''' </summary>
    Private Shared Function CRC(ByVal Str As String) As Boolean '温控仪 CRC校验
        Try
            Dim CRC_Num As Short
            Dim CRC_NumLast As String
            Dim CRC_Str((Str.Length - 4) \ 2) As String '去掉:和cr,计算剩下的字节数
            If Str.Length = 0 Then
                Return False '空值
            Else
                If Str(0) <> ":" Then
                    Return False '协议错误
                End If
                If Str(Str.Length - 1) <> vbCr Then
                    Return False '未收完
                End If
            End If
            For i = 0 To CRC_Str.Length - 1
                CRC_Str(i) = Mid(Str, (i + 1) * 2, 2)
            Next
            For i = 0 To CRC_Str.Length - 2
                CRC_Num = CRC_Num + CByte("&H" & CRC_Str(i)) '收到的字节累加起来
            Next
            CRC_Num = -CRC_Num '取反
            CRC_Num = CRC_Num And &HFF '仅保留 FF 内的字节
            CRC_NumLast = Hex(CRC_Num)
            Do Until CRC_NumLast.Length >= 2 '如果个位数,加个0
                CRC_NumLast = "0" & CRC_NumLast
            Loop
            If CRC_NumLast = CRC_Str(CRC_Str.Length - 1) Then '与末字节比较
                Return True  '正确
            End If
            Return False   '错误
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inverted sense: True means still incomplete (empty, or last character not CR), False means a
    ''' CR has arrived; callers loop Do Until Check(...) = False.
    ''' </summary>
    Private Shared Function Check(ByVal Str As String) As Boolean
        If Str.Length < 1 Then
            Return True '未收完
        Else
            If Str(Str.Length - 1) <> vbCr Then '没收到 vbCr 即没收完
                Return True '未收完
            Else
                Return False '收完了
            End If
        End If
    End Function
    ''' <summary>
    ''' Decodes a read reply that passed the checksum. Removing 7 characters drops ':', address,
    ''' function and byte count, leaving eight data digits, the checksum and CR. This relies on the
    ''' reply holding the two registers that every read frame requests.
    ''' </summary>
    Private Shared Function CRC_IN(ByVal Str As String, ByRef [Data] As Integer, ByVal Type As Boolean) As Boolean
        'TRUE 16位  FALSE 32位

        If CRC(Str) = False Then '检查接收状态
            Return False
        Else
            Dim Receive As String = Str
            Receive = Receive.Remove(0, 7)
            If Type = True Then
                ' Remove(4, 7) drops the second register, checksum and CR; the first four digits
                ' are kept as the 16-bit value.
                Receive = Receive.Remove(4, 7)
                Dim Num1 As String = Mid(Receive, 1, 2)
                Dim Num2 As String = Mid(Receive, 3, 2)
                Receive = Num1 & Num2
            Else
                ' Remove(8, 3) drops checksum and CR. The register order is then swapped so the
                ' second register becomes the high word: "0001","0002" turns into "00020001", i.e.
                ' 131073.
                Receive = Receive.Remove(8, 3)
                Dim Num1 As String = Mid(Receive, 1, 2)
                Dim Num2 As String = Mid(Receive, 3, 2)
                Dim Num3 As String = Mid(Receive, 5, 2)
                Dim Num4 As String = Mid(Receive, 7, 2)
                Receive = Num3 & Num4 & Num1 & Num2
            End If
            [Data] = CInt(CDbl("&H" & Receive))
            Return True '接收正常
        End If
    End Function

    ''' <summary>
    ''' Comparing with the sent frame first means a reply from another address, or one carrying
    ''' different data, fails before the checksum is computed.
    ''' </summary>
    Private Shared Function CRC_OUT(ByVal command As String, ByVal Str As String) As Boolean
        If command <> Str Then
            Return False
        Else
            If CRC(Str) = False Then '检查接收状态
                Return False
            End If
            Return True '接收正常
        End If
    End Function


    ''' <summary>
    ''' 读取数据
    ''' </summary>
    ''' <param name="Addr">通讯地址</param>
    ''' <param name="Command">寄存器名称 Command_Addr.XXX </param>
    ''' <returns></returns>
    Public Function Read_Data(ByVal Addr As Byte, ByVal Command As UInt16, ByRef [Data] As Integer, ByVal Type As Boolean) As Boolean
        'TRUE 16位  FALSE 32位
        Dim TimeManger As Integer
        ' Reads two registers at Command from controller Addr with function 03, then decodes them
        ' through CRC_IN: the first register as 16 bits when Type is True, or both as 32 bits when
        ' False. Return Nothing in the Catch yields False for a Boolean function.
        Dim Command_Str(5) As String
        Dim CRC_Str As String
        Try
            If Simulation = True Then
                [Data] = 0
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If

            ' Spin lock on the shared Busy flag: Exchange stores 1 and returns the old value, so
            ' the loop ends only for the caller that found 0, and the Finally block stores 0
            ' again. Every transaction method, for controllers and meters alike, uses this flag,
            ' so their port traffic is serialized.
            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1) '引用"System.Threading"
            Loop

            ' Controllers use 7 data bits with even parity, meters 8 bits with no parity; the
            ' settings are reapplied on every call because both kinds of device share this port.
            Me.BaudRate = DTC_BaudRate
            Me.DataBits = 7
            Me.Parity = Parity.Even
            Me.StopBits = StopBits.One

            Choose = Choose_.DTC
            ' Each field is two hex digits, zero-padded; Addr 1 becomes "01".
            Command_Str(0) = Hex(Addr) '读写
            If Command_Str(0).Length < 2 Then
                Command_Str(0) = "0" & Command_Str(0)
            End If
            Command_Str(1) = "03" '读写
            Command_Str(2) = Hex(Command \ 256)
            If Command_Str(2).Length < 2 Then
                Command_Str(2) = "0" & Command_Str(2)
            End If
            Command_Str(3) = Hex(Command Mod 256)
            If Command_Str(3).Length < 2 Then
                Command_Str(3) = "0" & Command_Str(3)
            End If
            ' Quantity 0002: two registers are always requested, which is the reply length
            ' CRC(String) and CRC_IN are laid out for.
            Command_Str(4) = "00" '读写
            Command_Str(5) = "02" '读写

            CRC_Str = CRC(Command_Str) '生成CRC
            ' Ack_Str and both buffers are cleared before writing, so leftovers from an earlier
            ' exchange cannot pass as this reply.
            Ack_Str = "" '清空上次的数据
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(CRC_Str) '发送数据
            Threading.Thread.Sleep(5) '等待接收返回
            ' Polls every 1 ms; with DTC_ReturnDelay at 100 the wait lasts at least about 105 ms
            ' before ALM is set and False returned.
            Do Until Check(Ack_Str) = False '检查是否收到 vbCr

                Threading.Thread.Sleep(1)  '通讯有接收顺延
                TimeManger = TimeManger + 1
                If TimeManger = DTC_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ' ALM is cleared as soon as a CR-terminated reply arrives, before the checksum is
            ' checked, so a corrupt reply returns False while ALM stays False.
            ALM = False
            If CRC_IN(Ack_Str, [Data], Type) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function
    ''' <summary>
    ''' Same exchange as the four-argument overload, except that it uses function 04 and always
    ''' decodes only the first register as 16 bits.
    ''' </summary>
    Public Function Read_Data(ByVal Addr As Byte, ByVal Command As UInt16, ByRef [Data] As Integer) As Boolean
        Dim TimeManger As Integer
        Dim Command_Str(5) As String
        Dim CRC_Str As String
        Try
            If Simulation = True Then
                [Data] = 0
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If
            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1)
            Loop

            Me.BaudRate = DTC_BaudRate
            Me.DataBits = 7
            Me.Parity = Parity.Even
            Me.StopBits = StopBits.One

            Choose = Choose_.DTC
            Command_Str(0) = Hex(Addr) '读写
            If Command_Str(0).Length < 2 Then
                Command_Str(0) = "0" & Command_Str(0)
            End If
            ' Function 04 here, versus 03 in the other overload, is the only difference in the
            ' request frame.
            Command_Str(1) = "04" '读写
            Command_Str(2) = Hex(Command \ 256)
            If Command_Str(2).Length < 2 Then
                Command_Str(2) = "0" & Command_Str(2)
            End If
            Command_Str(3) = Hex(Command Mod 256)
            If Command_Str(3).Length < 2 Then
                Command_Str(3) = "0" & Command_Str(3)
            End If
            Command_Str(4) = "00" '读写
            Command_Str(5) = "02" '读写

            CRC_Str = CRC(Command_Str) '生成CRC
            Ack_Str = "" '清空上次的数据
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(CRC_Str) '发送数据
            Threading.Thread.Sleep(5) '等待接收返回
            Do Until Check(Ack_Str) = False '检查是否收到 vbCr
                Threading.Thread.Sleep(1)  '通讯有接收顺延
                TimeManger = TimeManger + 1
                If TimeManger = DTC_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ALM = False
            If CRC_IN(Ack_Str, [Data], True) = True Then  '只操作16位
                Return True
            Else
                Return False
            End If
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function

    ''' <summary>
    ''' Writes one 16-bit value with function 06. Register and value are each padded to four hex
    ''' digits and split into two bytes. Hex of a Short gives at most four digits, with negatives in
    ''' 16-bit form: -1 gives FFFF, 250 gives 00FA.
    ''' </summary>
    Public Function Write_Data(ByVal Addr As Byte, ByVal Command As UInt16, ByVal [Data] As Short) As Boolean
        Dim TimeManger As Integer
        Dim Command_Str(5) As String
        Dim CRC_Str As String '生成CRC
        '功能码06 16位 主机发送
        Try
            If Simulation = True Then
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If

            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1)
            Loop

            Me.BaudRate = DTC_BaudRate
            Me.DataBits = 7
            Me.Parity = Parity.Even
            Me.StopBits = StopBits.One

            Choose = Choose_.DTC
            Command_Str(0) = Hex(Addr) '读写
            If Command_Str(0).Length < 2 Then
                Command_Str(0) = "0" & Command_Str(0)
            End If
            Command_Str(1) = "06" '读写
            Dim Check_Str As String = Hex(Command)
            Do Until Check_Str.Length >= 4
                Check_Str = "0" & Check_Str
            Loop
            Command_Str(2) = Mid(Check_Str, 1, 2)
            Command_Str(3) = Mid(Check_Str, 3, 2)
            Check_Str = Hex([Data])
            Do Until Check_Str.Length >= 4
                Check_Str = "0" & Check_Str
            Loop
            Command_Str(4) = Mid(Check_Str, 1, 2) '读写
            Command_Str(5) = Mid(Check_Str, 3, 2) '读写

            CRC_Str = CRC(Command_Str) '生成CRC
            Ack_Str = "" '清空上次的数据
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(CRC_Str) '发送数据
            Threading.Thread.Sleep(5) '等待接收返回
            ' Same wait and timeout rule as the reads, governed by DTC_ReturnDelay.
            Do Until Check(Ack_Str) = False '检查是否收到 vbCr
                Threading.Thread.Sleep(1)  '通讯有接收顺延
                TimeManger = TimeManger + 1
                If TimeManger = DTC_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ALM = False
            ' A write counts as done only when the reply equals the frame sent and also passes
            ' the checksum check.
            If CRC_OUT(CRC_Str, Ack_Str) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function

    ''' <summary>
    ''' Sets a single on/off point with function 05, sending FF00 or 0000 as the data field; success
    ''' needs the same echo-and-checksum match as Write_Data.
    ''' </summary>
    Public Function Write_Data_Bit(ByVal Addr As Byte, ByVal Command As UInt16, ByVal OnOff As Bit_OnOff) As Boolean
        Dim TimeManger As Integer
        Dim Command_Str(5) As String
        Dim CRC_Str As String
        'FF00=ON 0000=OFF 05
        '数据格式  : 01 05 10 00 FF 00 EC
        ' CRC  CR
        Try
            If Simulation = True Then
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If

            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1)
            Loop

            Me.BaudRate = DTC_BaudRate
            Me.DataBits = 7
            Me.Parity = Parity.Even
            Me.StopBits = StopBits.One

            Choose = Choose_.DTC
            Command_Str(0) = Hex(Addr) '读写
            If Command_Str(0).Length < 2 Then
                Command_Str(0) = "0" & Command_Str(0)
            End If
            Command_Str(1) = "05" '读写
            Dim Check_Str As String = Hex(Command)
            Do Until Check_Str.Length >= 4
                Check_Str = "0" & Check_Str
            Loop
            Command_Str(2) = Mid(Check_Str, 1, 2)
            Command_Str(3) = Mid(Check_Str, 3, 2)
            ' Bit_OnOff values already fit in four hex digits; the padding only matters for
            ' To_Off, whose Hex is "0" and becomes "0000".
            Check_Str = Hex(OnOff)
            Do Until Check_Str.Length >= 4
                Check_Str = "0" & Check_Str
            Loop
            Command_Str(4) = Mid(Check_Str, 1, 2) '读写
            Command_Str(5) = Mid(Check_Str, 3, 2) '读写

            CRC_Str = CRC(Command_Str) '生成CRC
            Ack_Str = "" '清空上次的数据
            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(CRC_Str) '发送数据
            Threading.Thread.Sleep(5) '等待接收返回
            Do Until Check(Ack_Str) = False '检查是否收到 vbCr
                Threading.Thread.Sleep(1)  '通讯有接收顺延
                TimeManger = TimeManger + 1
                If TimeManger = DTC_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ALM = False
            If CRC_OUT(CRC_Str, Ack_Str) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function

#End Region


#Region "ST03D"

    ''' <summary>
    ''' Fills the last two bytes of a meter frame: the XOR of every earlier byte, then 35 (0x23).
    ''' Example: the GetData frame 3F 01 01 gives 3F Xor 01 Xor 01 = 3F, so 3F 01 01 3F 23 is sent.
    ''' When PlcMemory.PLCRun is False it returns False without touching the frame, and the callers
    ''' then abort.
    ''' </summary>
    Public Shared Function CRC(ByRef command() As Byte) As Boolean  'XOR校验计算 (作为Master 发送)
        If PlcMemory.PLCRun = False Then  '主站停止运行.. 还想通?
            Return False
        End If
        Try
            Dim Num As Byte
            For i = 0 To command.Length - 3
                Num = Num Xor command(i)
            Next
            command(command.Length - 2) = Num
            command(command.Length - 1) = 35
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inverted sense, like Check: False means a complete valid reply, True means keep waiting.
    ''' Bytes 0 to 6 are XORed and must equal byte 7, and byte 8 must be 35. Because callers zero
    ''' Ack_Byte first, an unfilled buffer fails the 35 test and counts as incomplete; exceptions
    ''' also mean keep waiting.
    ''' </summary>
    Public Shared Function CRC_Return(ByVal Ack_Byte() As Byte, ByRef [Data] As Integer) As Boolean  'XOR接收计算 (作为Master 接收,校验)
        If PlcMemory.PLCRun = False Then  '主站停止运行.. 还想通?
            Return False
        End If
        Try
            Dim Num As Byte
            Dim NumStr(3) As String
            For i = 0 To 6
                Num = Num Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = Num And Ack_Byte(Ack_Byte.Length - 1) = 35 Then
                For i = 0 To 3
                    ' Bytes 3 to 6 carry the value most significant first. Each byte goes to two
                    ' hex digits and back to the same byte value; byte 3 lands at Num32 index 3
                    ' and byte 6 at index 0.
                    NumStr(i) = Hex(Ack_Byte(i + 3)) '第4位开始,返回 4个字节数据(int32)
                    If NumStr(i).Length < 2 Then NumStr(i) = "0" & NumStr(i)  '转成2位16进制..
                Next

                Dim Num32 As Bit32_Base
                Num32.By(3) = CByte("&H" & NumStr(0))
                Num32.By(2) = CByte("&H" & NumStr(1))
                Num32.By(1) = CByte("&H" & NumStr(2))
                Num32.By(0) = CByte("&H" & NumStr(3))
                [Data] = Num32.L
                Return False  '接收完毕
            End If
            Return True  '未接收完毕
        Catch ex As Exception
            Return True  '未接收完毕
        End Try
    End Function
    ''' <summary>
    ''' Same framing and XOR test as the overload above, without decoding a value; SetData uses it
    ''' to confirm the meter's reply.
    ''' </summary>
    Public Shared Function CRC_Return(ByVal Ack_Byte() As Byte) As Boolean  'XOR接收计算 (作为Master 接收,校验)
        If PlcMemory.PLCRun = False Then  '主站停止运行.. 还想通?
            Return False
        End If
        Try
            Dim Num As Byte
            For i = 0 To 6
                Num = Num Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = Num And Ack_Byte(Ack_Byte.Length - 1) = 35 Then
                Return False  '接收完毕
            End If
            Return True  '未接收完毕
        Catch ex As Exception
            Return True  '未接收完毕
        End Try
    End Function

    ''' 数据格式(设置):3D 01(站号1~63) 命令 00 00 00 00(设定值) 校验XOR 23
    ''' 校验:XOR 
    ''' 数据由(0)3D => (8)23   (3)到(6)为32位数据
    Public Function GetData(ByVal Addr As Byte, ByVal Fun As Command_FUN, ByRef ReturnData As Integer) As Boolean
        ' Asks meter Addr for the value chosen by Fun with a 5-byte frame starting 0x3F, waits for
        ' the 9-byte reply, and returns its 32-bit value in ReturnData. It returns False when
        ' PlcMemory.PLCRun is False, the port is closed, or the wait runs out.
        Dim TimeManger As Integer
        Dim byteStr(4) As Byte 'GetData(5 byte);SetData(9 byte)

        Try
            If PlcMemory.PLCRun = False Then
                Return False  '主站停止运行..  还怎么通?
            End If

            If Simulation = True Then
                ReturnData = 0
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If

            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1)
            Loop

            ' Meter line settings replace whatever a controller call left on the shared port.
            Me.BaudRate = ST03D_BaudRate
            Me.DataBits = 8
            Me.Parity = Parity.None
            Me.StopBits = StopBits.One

            Choose = Choose_.ST03D
            byteStr(0) = &H3F
            byteStr(1) = Addr

            byteStr(2) = Fun
            If CRC(byteStr) = False Then Return False '校验失败,不再访问设备

            ' The reset matters because a valid previous reply still in Ack_Byte would otherwise
            ' end the wait loop immediately.
            Array.Clear(Ack_Byte, 0, Ack_Byte.Length) '校验成功才开始清空数组吧,等待接收数据

            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(byteStr, 0, byteStr.Length) '发送数据
            Threading.Thread.Sleep(5) '等待接收返回

            ' Each pass re-checks the buffer MyDataReceived fills; up to ST03D_ReturnDelay passes
            ' of 1 ms follow the first 5 ms.
            Do Until CRC_Return(Ack_Byte, ReturnData) = False '检验压力仪数据
                Threading.Thread.Sleep(1)   '检查接收状态 延时

                TimeManger = TimeManger + 1
                If TimeManger = ST03D_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ALM = False
            Return True
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function
    ''' <summary>
    ''' Writes a 32-bit setting in a 9-byte frame starting 0x3D: address, command, four value bytes
    ''' most significant first, the XOR byte and 0x23. Data is ByRef, but this method changes it
    ''' only in simulation, where it is set to 0.
    ''' </summary>
    Public Function SetData(ByVal Addr As Byte, ByVal Fun As Command_FUN, ByRef [Data] As Integer) As Boolean
        Dim TimeManger As Integer
        Dim byteStr(8) As Byte 'GetData(5 byte);SetData(9 byte)
        Dim HexStr As String '预设定值转16进制(32位)
        Try
            If PlcMemory.PLCRun = False Then
                Return False  '主站停止运行.. 还怎么通?
            End If

            If Simulation = True Then
                [Data] = 0
                Return True
            End If

            If Me.IsOpen = False Then
                Return False
            End If

            Do Until Interlocked.Exchange(Busy, 1) = 0
                Threading.Thread.Sleep(1)
            Loop

            Me.BaudRate = ST03D_BaudRate
            Me.DataBits = 8
            Me.Parity = Parity.None
            Me.StopBits = StopBits.One

            Choose = Choose_.ST03D

            ' Hex of an Integer gives up to eight digits, negatives in 32-bit form; padding to
            ' eight keeps the four two-digit slices valid, e.g. 1000 gives 000003E8, sent as 00 00
            ' 03 E8.
            HexStr = Hex([Data]) '16进制 转32位..
            If HexStr.Length < 8 Then
                For i = HexStr.Length To 7
                    HexStr = "0" & HexStr
                Next
            End If
            byteStr(0) = &H3D
            byteStr(1) = Addr

            byteStr(2) = Fun
            byteStr(3) = CByte("&H" & Mid(HexStr, 1, 2))
            byteStr(4) = CByte("&H" & Mid(HexStr, 3, 2))
            byteStr(5) = CByte("&H" & Mid(HexStr, 5, 2))
            byteStr(6) = CByte("&H" & Mid(HexStr, 7, 2))

            If CRC(byteStr) = False Then Return False '校验失败,不再访问设备

            Array.Clear(Ack_Byte, 0, Ack_Byte.Length) '校验成功才开始清空数组吧,等待接收数据

            Me.DiscardInBuffer()
            Me.DiscardOutBuffer()
            Me.Write(byteStr, 0, byteStr.Length) '发送数据
            ' Waits 20 ms before polling, against 5 ms after the shorter GetData request.
            Threading.Thread.Sleep(20) '等待接收返回

            ' Only the reply's framing and XOR byte are checked here; its value bytes are not
            ' decoded.
            Do Until CRC_Return(Ack_Byte) = False '检验压力仪数据
                Threading.Thread.Sleep(1)  '检查接收状态 延时

                TimeManger = TimeManger + 1
                If TimeManger = ST03D_ReturnDelay Then
                    ALM = True
                    Return False
                End If
            Loop
            ALM = False
            Return True
        Catch ex As Exception '超时或其他错误
            ALM = True
            Return Nothing
        Finally
            ' Releasing Busy in Finally frees the port for the next transaction on every exit
            ' path, including timeouts and exceptions.
            Interlocked.Exchange(Busy, 0)  '空出缓冲,接收其他指令,允许发送数据
        End Try
    End Function

#End Region


End Class
