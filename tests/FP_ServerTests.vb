Imports System.Collections.Concurrent

''' <summary>
''' FP_Server on a serial line whose pump raises DataReceived. The test is the host: it sends frames
''' of "%", the station, the command and its fields, the BCC (the XOR of all before it as two hex
''' digits) and CR LF, and reads the replies.
''' </summary>
Public Class FP_ServerTests
    Implements IDisposable
    Private ReadOnly Server As New FP_Server(7)
    Private ReadOnly Line As New SerialLine(Server, True)
    ''' <summary>
    ''' The ReceivedText handler fills this queue, and Exchange takes one entry from it per frame
    ''' sent.
    ''' </summary>
    Private ReadOnly Replies As New BlockingCollection(Of String)

    Shared Sub New()
        ' This runs once for the class, before the first test instance is built.
        SerialLine.TakeThreshold()
    End Sub

    Public Sub New()
        PlcMemory.PLCRun = True
        ' TextEnd is the CR LF terminator that ends both the frames sent and the replies.
        Line.TextEnd = vbCrLf
        AddHandler Line.ReceivedText, AddressOf Replies.Add
        Assert.True(Server.SerialPort_Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.SerialPort_Close()
        Line.Dispose()
    End Sub

    Private Shared Function Bcc(Frame As String) As String
        ' XOR of every ASCII byte, as two uppercase hex digits. For "%0": &H25 Xor &H30 = &H15,
        ' giving "15".
        Return Text.Encoding.ASCII.GetBytes(Frame).Aggregate(CByte(0), Function(a, b) a Xor b).ToString("X2")
    End Function

    ''' <summary>
    ''' Sends Frame as it is and gives the reply, checked and without its BCC, or Nothing when none
    ''' comes.
    ''' </summary>
    Private Function Exchange(Frame As String) As String
        Line.Send(Frame & vbCrLf)
        Dim reply As String = Nothing
        ' Nothing means no reply arrived within 500 ms.
        If Not Replies.TryTake(reply, 500) Then Return Nothing
        ' The last two characters are the reply's BCC, which is checked against the text before
        ' them.
        Dim text = reply.Substring(0, reply.Length - 2)
        Assert.Equal(Bcc(text), reply.Substring(text.Length))
        Return text
    End Function

    Private Function Send(Frame As String) As String
        ' Appends the correct BCC; Exchange is used directly when a test needs a wrong one.
        Return Exchange(Frame & Bcc(Frame))
    End Function

    <Fact>
    Public Sub HostWritesAndReadsBits()
        Assert.Equal("01WCC", Send("%01#WCSX00111"))
        Assert.Equal("01WCC", Send("%01#WCSR010A1"))
        Assert.True(PlcMemory.R(10.1))
        ' Each write is checked twice, through PlcMemory and through the host's own read reply.
        Assert.Equal("01RCC1", Send("%01#RCSR010A"))
        Assert.Equal("01WCC", Send("%01#WCM3X00211R01211\00051"))
        ' One multi-write frame sets an X bit, an R bit and a timer's Out at once.
        Assert.Equal({True, True, True}, {PlcMemory.X(2.01), PlcMemory.R(12.01), PlcMemory.T(5).Out})
        Assert.Equal("01RCC11011", Send("%01#RCM5X0011R010AR0100X0021\0005"))
    End Sub

    <Fact>
    Public Sub HostWritesAndReadsWordAreas()
        Assert.Equal("01WCC", Send("%01#WDSR000500061234ABCD"))
        Assert.Equal("01RCC1234ABCD", Send("%01#RDSR00050006"))
        ' This frame has no "#" and gets a different reply code. Its single value 0102 lands in
        ' both words of the range, as the read below shows.
        Assert.Equal("01WRR", Send("%01RDRR000500060102"))
        Assert.Equal("01RCC01020102", Send("%01#RDSR00050006"))
    End Sub

    <Fact>
    Public Sub HostWritesAndReadsDataWords()
        Assert.Equal("01MCC", Send("%01MWSD001000010134127856"))
        ' Data fields go low byte first: "3412" stores &H1234, and the read below returns the same
        ' bytes.
        Assert.Equal(&H1234, CInt(PlcMemory.DT(100).U))
        Assert.Equal("01MCC34127856", Send("%01MCSD0010000101"))
        Assert.Equal("01MRC", Send("%01MWRD0010000101FFFF"))
        ' A single FFFF in the range write fills both words.
        Assert.Equal("01MCCFFFFFFFF", Send("%01MCSD0010000101"))
    End Sub

    <Fact>
    Public Sub HostSetsATimer()
        Assert.Equal("01SVC", Send("%01WSR0005000503E8"))
        Assert.Equal("01SSC03E8", Send("%01WSS00050005"))
        Assert.Equal("01EVC", Send("%01SSR000500050064"))
        ' After the write above, this read returns 0064 in place of the 03E8 set first.
        Assert.Equal("01RVC0064", Send("%01RSC00050005"))
    End Sub

    <Fact>
    Public Sub HostMonitorsTheRegisteredWords()
        PlcMemory.DT(10).U = &H1234
        PlcMemory.DT(11).U = 5
        PlcMemory.WR(40).U = &HABCD
        Assert.Equal("01RMC", Send("%01MCRR0010X0020"))
        Assert.Equal("01WMC", Send("%01MCWD00010D00011[R0040"))
        ' The monitor reply carries each registered word low byte first: &H1234 as 3412, 5 as 0500
        ' and &HABCD as CDAB.
        Assert.Equal("01RMM002000C34120500CDAB", Send("%01MCM"))
    End Sub

    <Fact>
    Public Sub AWrongBccOrAnotherStationGetsNoReply()
        ' The BCC comes from a different frame, so the server stays silent, as it does for station
        ' 02 below.
        Assert.Null(Exchange("%01#RCSX0011" & Bcc("%01#RCSX0012")))
        Assert.Null(Send("%02#RCSX0011"))
        ' The server still answers a correct frame after the two rejected ones.
        Assert.Equal("01RCC0", Send("%01#RCSX0012"))
    End Sub

    <Fact>
    Public Sub HistoryRecordsTheExchange()
        ' History is shared, so it is cleared before checking that this exchange adds exactly
        ' these two entries.
        FP_Server.History.Clear()
        PlcMemory.Y(3.04) = True
        Send("%01#RCSY0034")
        Assert.Equal({"Ack_Str:%01#RCSY0034" & Bcc("%01#RCSY0034"), "FP Return:01RCC1"}, FP_Server.History)
    End Sub
End Class
