Imports System.IO.Ports
Imports System.Threading
Imports System.Text

Public Class FP_Server : Inherits SerialPort

    ''' <summary>
    ''' Compared with the two decimal digits at positions 1-2 of each request, and echoed in every
    ''' reply as Station \ 10 followed by Station Mod 10, so station 1 is sent as "01".
    ''' </summary>
    Friend Station As UInt16 = 1
    ''' <summary>
    ''' Number of milliseconds Write_Data waits through Thread.Sleep before every reply is written.
    ''' </summary>
    Public Sleep As UInt16 = 2
    ''' <summary>
    ''' Shared by every instance, so all ports log into the same list, which is constructed with 50;
    ''' AddMsg is the only writer in this class.
    ''' </summary>
    Public Shared Property History As RunnelList(Of String) = New RunnelList(Of String)(50)
    ''' <summary>
    ''' Set while Execute runs. A DataReceived event that arrives meanwhile returns at once without
    ''' reading, so its bytes stay in the input buffer.
    ''' </summary>
    Private Busy As Boolean
    ''' <summary>
    ''' Holds the line currently being handled, without its CRLF, because ReadLine strips NewLine.
    ''' Execute parses it and MyDataReceived clears it afterwards.
    ''' </summary>
    Private Ack_Str As String
    ''' <summary>
    ''' One entry registered by MCR or MCW: a type letter plus the address digits exactly as they
    ''' appeared in the request.
    ''' </summary>
    Private Structure MG_Type
        Dim Type As String
        Dim Addr As String
    End Structure
    ''' <summary>
    ''' Filled by MCR with X, Y or R entries that have 4-character addresses; MCM uses only its
    ''' count and never reads these addresses.
    ''' </summary>
    Private MG_B As New List(Of MG_Type)
    ''' <summary>
    ''' Filled by MCW and read by MCM, which looks up a 4-hex-digit value for each entry according
    ''' to its Type.
    ''' </summary>
    Private MG_D As New List(Of MG_Type)
    ''' <summary>
    ''' Prefix written before the station digits of every reply.
    ''' </summary>
    Private Head As String = ""

    ''' <summary>
    ''' Sets the default line settings: COM1, 115200 baud, 8 data bits, odd parity and one stop bit.
    ''' DataReceived is raised once at least 3 bytes are buffered, and ReadLine splits requests on
    ''' CRLF.
    ''' </summary>
    Public Sub New()
        PortName = "COM1"
        BaudRate = 115200
        DataBits = 8
        Parity = Parity.Odd
        StopBits = StopBits.One
        ReceivedBytesThreshold = 3
        NewLine = vbCrLf
        AddHandler DataReceived, AddressOf MyDataReceived
    End Sub
    ''' <summary>
    ''' Same settings as the default constructor, but the port name is built from the number, so 3
    ''' gives "COM3".
    ''' </summary>
    Public Sub New(PortNum As UInt16)
        PortName = "COM" & PortNum
        BaudRate = 115200
        DataBits = 8
        Parity = Parity.Odd
        StopBits = StopBits.One
        ReceivedBytesThreshold = 3
        NewLine = vbCrLf
        AddHandler DataReceived, AddressOf MyDataReceived
    End Sub

    ''' <summary>
    ''' Closes the port first if it is already open, so calling this again reopens it. Any exception
    ''' from Close or Open is swallowed and turned into a False result. Ack_Str is cleared so no
    ''' stale line is carried into the new session.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        Try
            If IsOpen = True Then Close()
            Open()
            AddMsg("FP: " & PortName)
            Ack_Str = ""
            SerialPort_Open = True
        Catch ex As Exception
            SerialPort_Open = False
        End Try
    End Function
    ''' <summary>
    ''' Every exception is swallowed, and the log line has the same format as the one written on
    ''' open.
    ''' </summary>
    Public Sub SerialPort_Close()
        Try
            If IsOpen = True Then Close()
            AddMsg("FP: " & PortName)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads exactly one line for each event. An empty line is ignored. Any exception, whether from
    ''' ReadLine or from parsing in Execute (a Substring past the end, or CInt on a non-digit),
    ''' lands in the Catch. The Catch resets Busy, so later requests are still served, and no reply
    ''' is sent for the failed line.
    ''' </summary>
    Private Sub MyDataReceived()
        Try
            If Busy = True Then Exit Sub
            If BytesToRead > 0 Then
                Ack_Str = ReadLine()
                If Ack_Str.Length > 0 Then
                    Busy = True
                    Execute()
                    ' Drops anything still queued for output once the reply for this line has been
                    ' written.
                    DiscardOutBuffer()
                    Ack_Str = ""
                    Busy = False
                End If
            End If
        Catch ex As Exception
            Ack_Str = ""
            Busy = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles one request in Ack_Str, with the station at positions 1-2 and a hex check code in
    ''' the last two characters. Select Case True takes the first Case whose Contains test is true,
    ''' anywhere in the line. The order of the cases therefore decides the command when the payload
    ''' also happens to contain another code. A station mismatch, a failed check or an unknown
    ''' command produces no reply at all.
    ''' </summary>
    Private Sub Execute()
        Dim cb As CHData
        Dim StrIn As String = ""
        Dim DI As String = ""
        ' Val("01") gives 1; text that does not start with digits gives 0, which does not match
        ' the default station.
        If Station = Val(Ack_Str.Substring(1, 2)) Then '通道相符
            ' CRC_Return also fails whenever PlcMemory.PLCRun is False, so nothing is answered
            ' while that flag is off.
            If CRC_Return(Ack_Str) = True Then
                AddMsg("Ack_Str:" & Ack_Str)
                Select Case True
                    Case Ack_Str.Contains("RCS")
                        ' Single-contact read: the type character is at position 7 and its address
                        ' follows from position 8.
                        DI = Ack_Str.Substring(7, 1)
                        Select Case DI
                            Case "X"
                                ' The address is three decimal digits plus one hex digit over 100,
                                ' so "012" and "A" give 12 + 10/100 = 12.1, which is stored into
                                ' cb.Addr.
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                ' If the stored value is a Boolean, CInt(True) is -1 in VB, and
                                ' Math.Abs turns it into the digit 1, so the reply ends in 0 or 1.
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & Math.Abs(CInt(PlcMemory.X(cb.Addr)))
                                Write_Data(StrIn)
                            Case "Y"
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & Math.Abs(CInt(PlcMemory.Y(cb.Addr)))
                                Write_Data(StrIn)
                            Case "R"
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & Math.Abs(CInt(PlcMemory.R(cb.Addr)))
                                Write_Data(StrIn)
                            ' For "\" the four characters at positions 8-11 form a plain decimal
                            ' index into PlcMemory.T, with no hex part.
                            Case "\"
                                cb.Addr = CInt(Ack_Str.Substring(8, 4))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & Math.Abs(CInt(PlcMemory.T(cb.Addr).Out))
                                Write_Data(StrIn)
                            Case "]"
                                cb.Addr = CInt(Ack_Str.Substring(8, 4))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & Math.Abs(CInt(PlcMemory.C(cb.Addr).Out))
                                Write_Data(StrIn)
                        End Select
                    ' Single-contact write: same address layout as RCS, with the new value as one
                    ' decimal digit at position 12.
                    Case Ack_Str.Contains("WCS")
                        DI = Ack_Str.Substring(7, 1)
                        Select Case DI
                            Case "X"
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                PlcMemory.X(cb.Addr) = CInt(Ack_Str.Substring(12, 1))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "Y"
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                PlcMemory.Y(cb.Addr) = CInt(Ack_Str.Substring(12, 1))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "R"
                                cb.Addr = CInt(Ack_Str.Substring(8, 3)) + CInt("&H" & Ack_Str.Substring(11, 1)) / 100
                                ' Any nonzero digit sets R to True and 0 sets it to False.
                                If CInt(Ack_Str.Substring(12, 1)) <> 0 Then
                                    PlcMemory.R(cb.Addr) = True
                                Else
                                    PlcMemory.R(cb.Addr) = False
                                End If
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "\"
                                cb.Addr = CInt(Ack_Str.Substring(8, 4))
                                PlcMemory.T(cb.Addr).Out = CInt(Ack_Str.Substring(12, 1))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "]"
                                cb.Addr = CInt(Ack_Str.Substring(8, 4))
                                PlcMemory.C(cb.Addr).Out = CInt(Ack_Str.Substring(12, 1))
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                        End Select
                    ' The digit at position 7 is the entry count, so there are at most 9 entries.
                    ' Each entry is 5 characters from position 8: a type, then three digits plus a
                    ' hex digit, or four digits for "\" and "]". A count of 2 puts the entries at
                    ' 8-12 and 13-17. An unknown type adds no digit, so the reply gets shorter.
                    Case Ack_Str.Contains("RCM")
                        For i As Integer = 0 To CInt(Ack_Str.Substring(7, 1)) - 1
                            DI = Ack_Str.Substring(8 + i * 5, 1)
                            Select Case DI
                                Case "X"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 5, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 5, 1)) / 100
                                    StrIn = StrIn & Math.Abs(CInt(PlcMemory.X(cb.Addr)))
                                Case "Y"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 5, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 5, 1)) / 100
                                    StrIn = StrIn & Math.Abs(CInt(PlcMemory.Y(cb.Addr)))
                                Case "R"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 5, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 5, 1)) / 100
                                    StrIn = StrIn & Math.Abs(CInt(PlcMemory.R(cb.Addr)))
                                Case "\"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 5, 4))
                                    StrIn = StrIn & Math.Abs(CInt(PlcMemory.T(cb.Addr).Out))
                                Case "]"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 5, 4))
                                    StrIn = StrIn & Math.Abs(CInt(PlcMemory.C(cb.Addr).Out))
                            End Select
                        Next
                        ' The reply lists one 0/1 digit per entry, in request order.
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & StrIn
                        Write_Data(StrIn)
                    ' Entries are 6 characters: type, a 4-character address, then the value digit.
                    ' For i = 1 the type is at 14, the address at 15-18 and the value at 19.
                    Case Ack_Str.Contains("WCM")
                        For i As Integer = 0 To CInt(Ack_Str.Substring(7, 1)) - 1
                            DI = Ack_Str.Substring(8 + i * 6, 1)
                            Select Case DI
                                Case "X"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 6, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 6, 1)) / 100
                                    PlcMemory.X(cb.Addr) = CInt(Ack_Str.Substring(13 + i * 6, 1))
                                Case "Y"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 6, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 6, 1)) / 100
                                    PlcMemory.Y(cb.Addr) = CInt(Ack_Str.Substring(13 + i * 6, 1))
                                Case "R"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 6, 3)) + CInt("&H" & Ack_Str.Substring(12 + i * 6, 1)) / 100
                                    PlcMemory.R(cb.Addr) = CInt(Ack_Str.Substring(13 + i * 6, 1))
                                Case "\"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 6, 4))
                                    StrIn = Math.Abs(CInt(PlcMemory.T(cb.Addr).Out))
                                    PlcMemory.T(cb.Addr).Out = CInt(Ack_Str.Substring(13 + i * 6, 1))
                                Case "]"
                                    cb.Addr = CInt(Ack_Str.Substring(9 + i * 6, 4))
                                    StrIn = Math.Abs(CInt(PlcMemory.C(cb.Addr).Out))
                                    PlcMemory.C(cb.Addr).Out = CInt(Ack_Str.Substring(13 + i * 6, 1))
                            End Select
                        Next
                        ' The reply carries no data, whatever was put in StrIn inside the loop.
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                        Write_Data(StrIn)

                    ' Word read: the type is at 7, the start word at 8-11 and the end word at
                    ' 12-15, and the range is inclusive. 0000 to 0002 reads 3 words, or 12 hex
                    ' characters. An end below the start runs the loop zero times and sends a
                    ' reply with no data.
                    Case Ack_Str.Contains("RDS")
                        DI = Ack_Str.Substring(7, 1)
                        Select Case DI
                            Case "X"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    ' HexStr4 sends each word low byte first.
                                    StrIn += HexStr4(PlcMemory.WX(Addr + i).U)
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & StrIn
                                Write_Data(StrIn)
                            Case "Y"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    StrIn += HexStr4(PlcMemory.WY(Addr + i).U)
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & StrIn
                                Write_Data(StrIn)
                            Case "R"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    StrIn += HexStr4(PlcMemory.WR(Addr + i).U)
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "RCC" & StrIn
                                Write_Data(StrIn)
                        End Select
                    ' Word write with the same header as RDS. The new values start at position 16,
                    ' four hex characters per word, one after another in address order.
                    Case Ack_Str.Contains("WDS")
                        DI = Ack_Str.Substring(7, 1)
                        Select Case DI
                            Case "X"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    ' The string overload of HexStr4 is chosen here because the
                                    ' argument is a String.
                                    PlcMemory.WX(Addr + i).U = HexStr4(Ack_Str.Substring(16 + i * 4, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "Y"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    PlcMemory.WY(Addr + i).U = HexStr4(Ack_Str.Substring(16 + i * 4, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                            Case "R"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(8, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 4)) - Addr
                                    PlcMemory.WR(Addr + i).U = HexStr4(Ack_Str.Substring(16 + i * 4, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WCC"
                                Write_Data(StrIn)
                        End Select

                    ' Fields sit one position earlier than in RDS: the type is at 6, the start at
                    ' 7-10 and the end at 11-14. The single value at 15-18 is written into every
                    ' word of the range, and the reply code is "WRR".
                    Case Ack_Str.Contains("RDR")
                        DI = Ack_Str.Substring(6, 1)
                        Select Case DI
                            Case "X"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(11, 4)) - Addr
                                    PlcMemory.WX(Addr + i).U = HexStr4(Ack_Str.Substring(15, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WRR"
                                Write_Data(StrIn)
                            Case "Y"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(11, 4)) - Addr
                                    PlcMemory.WY(Addr + i).U = HexStr4(Ack_Str.Substring(15, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WRR"
                                Write_Data(StrIn)
                            Case "R"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 4))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(11, 4)) - Addr
                                    PlcMemory.WR(Addr + i).U = HexStr4(Ack_Str.Substring(15, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "WRR"
                                Write_Data(StrIn)
                        End Select
                    ' Only type "D" is handled. Addresses are five digits: the start is at 7-11
                    ' and the inclusive end at 12-16, and each DT word is returned as 4 hex
                    ' characters.
                    Case Ack_Str.Contains("MCS")
                        DI = Ack_Str.Substring(6, 1)
                        Select Case DI
                            Case "D"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 5))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 5)) - Addr
                                    If Addr + i >= 8 And Addr + i <= 15 Then
                                        StrIn += HexStr4(PlcMemory.DT(Addr + i).U)
                                    Else
                                        StrIn += HexStr4(PlcMemory.DT(Addr + i).U)
                                    End If
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "MCC" & StrIn
                                Write_Data(StrIn)
                        End Select
                    ' Writes DT words from the start address, taking the values from position 17
                    ' onward, 4 hex characters per word.
                    Case Ack_Str.Contains("MWS")
                        DI = Ack_Str.Substring(6, 1)
                        Select Case DI
                            Case "D"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 5))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 5)) - Addr
                                    PlcMemory.DT(Addr + i).U = HexStr4(Ack_Str.Substring(17 + i * 4, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "MCC"
                                Write_Data(StrIn)
                        End Select
                    ' Fills every DT word in the range with the one value at positions 17-20; the
                    ' reply code is "MRC".
                    Case Ack_Str.Contains("MWR")
                        DI = Ack_Str.Substring(6, 1)
                        Select Case DI
                            Case "D"
                                Dim Addr As Integer = CInt(Ack_Str.Substring(7, 5))
                                For i As Integer = 0 To CInt(Ack_Str.Substring(12, 5)) - Addr
                                    PlcMemory.DT(Addr + i).U = HexStr4(Ack_Str.Substring(17, 4))
                                Next
                                StrIn = Head & (Station \ 10) & (Station Mod 10) & "MRC"
                                Write_Data(StrIn)
                        End Select
                    ' No type character here: the start T index is at 6-9 and the inclusive end at
                    ' 10-13. Each SV is returned as 4 hex characters under "SSC".
                    Case Ack_Str.Contains("WSS")
                        Dim Addr As Integer = CInt(Ack_Str.Substring(6, 4))
                        For i As Integer = 0 To CInt(Ack_Str.Substring(10, 4)) - Addr
                            StrIn += HexStr4(PlcMemory.T(Addr + i).SV)
                        Next
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "SSC" & StrIn
                        Write_Data(StrIn)
                    ' Writes SV for each T in the range, with values taken 4 hex characters at a
                    ' time from position 14; the reply code is "SVC".
                    Case Ack_Str.Contains("WSR")
                        Dim Addr As Integer = CInt(Ack_Str.Substring(6, 4))
                        For i As Integer = 0 To CInt(Ack_Str.Substring(10, 4)) - Addr
                            PlcMemory.T(Addr + i).SV = HexStr4(Ack_Str.Substring(14 + i * 4, 4))
                        Next
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "SVC"
                        Write_Data(StrIn)
                    ' Same range layout as WSS, but EV is read and the reply code is "RVC".
                    Case Ack_Str.Contains("RSC")
                        Dim Addr As Integer = CInt(Ack_Str.Substring(6, 4))
                        For i As Integer = 0 To CInt(Ack_Str.Substring(10, 4)) - Addr
                            StrIn += HexStr4(PlcMemory.T(Addr + i).EV)
                        Next
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "RVC" & StrIn
                        Write_Data(StrIn)
                    ' Same layout as WSR, but EV is written and the reply code is "EVC".
                    Case Ack_Str.Contains("SSR")
                        Dim Addr As Integer = CInt(Ack_Str.Substring(6, 4))
                        For i As Integer = 0 To CInt(Ack_Str.Substring(10, 4)) - Addr
                            PlcMemory.T(Addr + i).EV = HexStr4(Ack_Str.Substring(14 + i * 4, 4))
                        Next
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "EVC"
                        Write_Data(StrIn)

                    ' A "0" at position 6 only clears MG_B. Otherwise the list is rebuilt from
                    ' position 6 in 5-character entries (X, Y or R plus 4 address characters). The
                    ' scan stops at the first other character, and the hex digits of the check
                    ' code can never be X, Y or R.
                    Case Ack_Str.Contains("MCR")
                        If Ack_Str.Substring(6, 1) = "0" Then
                            MG_B.Clear()
                        Else
                            MG_B.Clear()
                            Dim i As Integer = 6
                            Do While True
                                Select Case Ack_Str.Substring(i, 1)
                                    Case "X", "Y", "R"
                                        Dim A As New MG_Type
                                        A.Type = Ack_Str.Substring(i, 1)
                                        A.Addr = Ack_Str.Substring(i + 1, 4)
                                        MG_B.Add(A)
                                        i += 5
                                    Case Else
                                        Exit Do
                                End Select
                            Loop
                        End If
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "RMC"
                        Write_Data(StrIn)
                    ' A "0" at position 6 clears MG_D. Otherwise entries are 6 characters. "D" is
                    ' followed by a 5-digit address. "[" is followed by a type letter and a
                    ' 4-digit address, and that letter is stored as the Type.
                    Case Ack_Str.Contains("MCW")
                        If Ack_Str.Substring(6, 1) = "0" Then
                            MG_D.Clear()
                        Else
                            MG_D.Clear()
                            Dim i As Integer = 6
                            Do While True
                                Select Case Ack_Str.Substring(i, 1)
                                    Case "D"
                                        Dim A As New MG_Type
                                        A.Type = Ack_Str.Substring(i, 1)
                                        A.Addr = Ack_Str.Substring(i + 1, 5)
                                        MG_D.Add(A)
                                        i += 6
                                    Case "["
                                        Dim A As New MG_Type
                                        A.Type = Ack_Str.Substring(i + 1, 1)
                                        A.Addr = Ack_Str.Substring(i + 2, 4)
                                        MG_D.Add(A)
                                        i += 6
                                    Case Else
                                        Exit Do
                                End Select
                            Loop
                        End If
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "WMC"
                        Write_Data(StrIn)
                    ' Reply data starts with "0". Next comes MG_B: either a 2-hex count followed
                    ' by one "0" per entry, or a lone "0" when the list is empty. Then MG_D
                    ' follows: either a 2-hex value of count*4 followed by 4 hex characters per
                    ' entry, or a lone "0". With 2 MG_B and 3 MG_D entries this gives "0" "02"
                    ' "00" "0C" plus 12 hex characters.
                    Case Ack_Str.Contains("MCM")
                        StrIn = "0"
                        If MG_B.Count > 0 Then
                            StrIn += HexStr2(CByte(MG_B.Count))
                            For i As Integer = 0 To MG_B.Count - 1
                                StrIn += "0"
                            Next
                        Else
                            StrIn += "0"
                        End If
                        If MG_D.Count > 0 Then
                            ' CByte throws once MG_D has more than 63 entries (64 * 4 = 256). The
                            ' exception is caught in MyDataReceived, and no reply is sent.
                            StrIn += HexStr2(CByte(MG_D.Count * 4))
                            For i As Integer = 0 To MG_D.Count - 1
                                ' An entry registered through "[" with a letter other than D, X, Y
                                ' or R adds nothing here, so the data becomes shorter than the
                                ' count announced.
                                Select Case MG_D(i).Type
                                    Case "D"
                                        StrIn += HexStr4(PlcMemory.DT(CInt(MG_D(i).Addr)).U)
                                    Case "X"
                                        StrIn += HexStr4(PlcMemory.WX(CInt(MG_D(i).Addr)).U)
                                    Case "Y"
                                        StrIn += HexStr4(PlcMemory.WY(CInt(MG_D(i).Addr)).U)
                                    Case "R"
                                        StrIn += HexStr4(PlcMemory.WR(CInt(MG_D(i).Addr)).U)
                                End Select
                            Next

                        Else
                            StrIn += "0"
                        End If
                        StrIn = Head & (Station \ 10) & (Station Mod 10) & "RMM" & StrIn
                        Write_Data(StrIn)
                    ' Only logged; the sender gets no reply.
                    Case Else
                        AddMsg("Command Error")
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when the port is closed. Otherwise it appends the XOR check code and an
    ''' explicit CRLF, because Write does not add NewLine, then waits Sleep milliseconds and sends.
    ''' The log entry shows the reply without its check code.
    ''' </summary>
    Private Sub Write_Data(CommandStr As String)
        If IsOpen = True Then
            DiscardOutBuffer()
            Dim ack As String
            ack = CRC(CommandStr) & vbCrLf
            Thread.Sleep(Sleep)
            Write(ack)
            AddMsg("FP Return:" & CommandStr)
        End If
    End Sub
    Private Sub AddMsg(Str As String)
        History.Add(Str)
    End Sub
    ''' <summary>
    ''' XORs every UTF-8 byte of the command and appends the result as two hex digits. For "01RCC1"
    ''' the running XOR is 30^31=01, ^52=53, ^43=10, ^43=53, ^31=62, which gives "01RCC162".
    ''' </summary>
    Private Function CRC(Command As String) As String
        Dim B As Byte, Data() As Byte
        If PlcMemory.PLCRun = False Then Return False
        Try
            Data = Encoding.UTF8.GetBytes(Command)
            For i = 0 To Data.Length - 1
                B = B Xor Data(i)
            Next
            Return Command & HexStr2(B)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Takes the last two characters as the expected hex check code and XORs every byte before
    ''' them. Indexing up to Length - 3 matches the character positions only while the line is
    ''' single-byte text. A line shorter than two characters makes Substring throw, which is caught
    ''' and returns False.
    ''' </summary>
    Private Function CRC_Return(Command As String) As Boolean
        Dim B As Byte, Data() As Byte
        If PlcMemory.PLCRun = False Then Return False
        Try

            Dim CRC As String = Command.Substring(Command.Length - 2, 2)
            Data = Encoding.UTF8.GetBytes(Command)
            For i = 0 To Data.Length - 3
                B = B Xor Data(i)
            Next
            If B = CByte("&H" & CRC) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Splits the word into high and low bytes and returns the low byte first, so &amp;H1234
    ''' becomes "3412".
    ''' </summary>
    Private Function HexStr4(Data As UShort) As String
        Dim High As String = HexStr2(CByte(Data \ 256))
        Dim Low As String = HexStr2(CByte(Data Mod 256))
        Return Low & High
    End Function
    ''' <summary>
    ''' Puts the first hex pair of the text into BB.By(0) and the second into BB.By(1), then returns
    ''' BB.U. Each "&amp;H" string is converted implicitly to a byte.
    ''' </summary>
    Private Function HexStr4(DataStr As String) As UShort
        Dim BB As New Bit16_Base
        BB.By(0) = "&H" & DataStr.Substring(0, 2)
        BB.By(1) = "&H" & DataStr.Substring(2, 2)
        Return BB.U
    End Function
    ''' <summary>
    ''' Hex returns uppercase digits without a leading zero, so a single digit is padded; &amp;H0A
    ''' gives "A", which becomes "0A".
    ''' </summary>
    Private Function HexStr2(Data As Byte) As String
        Dim S As String = Hex(Data)
        If S.Length < 2 Then S = "0" & S
        Return S
    End Function
End Class
