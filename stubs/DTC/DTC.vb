' Stand-in for a DTC temperature controller on the RS485 line. It answers the ASCII frames for its
' address (":", hex pairs, the LRC pair, CR) from its own tables: 03 and 04 read one or two
' registers, 06 writes a register and echoes the frame, 05 writes a coil (FF00 on, 0000 off) and
' echoes. Answers end with CR LF. A frame for another address, with a wrong LRC or another function
' gets no answer; bytes before a frame's ":" (the force gauges' frames on the same line) are skipped.
Public Class DTC
    Public Address As Byte = 1
    ''' <summary>
    ''' The registers and coils, by address.
    ''' </summary>
    Public Registers As New Dictionary(Of Integer, Integer)
    Public Coils As New Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' While set, answers go out with a wrong LRC.
    ''' </summary>
    Public BadChecksum As Boolean
    Private ReadOnly Line As SerialLine

    Public Sub New(Line As SerialLine)
        Me.Line = Line
        Line.TextEnd = vbCr
        AddHandler Line.ReceivedText, AddressOf Receive
    End Sub

    Private Sub Receive(Frame As String)
        If Frame.Contains(":") Then Answer(Frame.Substring(Frame.LastIndexOf(":") + 1))
    End Sub

    Private Sub Answer(Hex As String)
        Dim b As Byte()
        Try
            b = Enumerable.Range(0, Hex.Length \ 2).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray()
        Catch ex As FormatException
            Exit Sub
        End Try
        If b.Length <> 7 OrElse Lrc(b.Take(6)) <> b(6) OrElse b(0) <> Address Then Exit Sub
        Dim reg = b(2) * 256 + b(3), value = b(4) * 256 + b(5)
        Dim reply As New List(Of Byte)(b.Take(6))
        Select Case b(1)
            Case 3, 4
                reply.RemoveRange(2, 4)
                reply.Add(CByte(value * 2))
                For r = reg To reg + value - 1
                    Dim v As Integer
                    Registers.TryGetValue(r, v)
                    reply.AddRange({CByte(v >> 8 And &HFF), CByte(v And &HFF)})
                Next
            Case 6
                Registers(reg) = value
            Case 5
                Coils(reg) = value = &HFF00
            Case Else
                Exit Sub
        End Select
        reply.Add(If(BadChecksum, Not Lrc(reply), Lrc(reply)))
        Line.Send(":" & String.Concat(reply.Select(Function(x) x.ToString("X2"))) & vbCrLf)
    End Sub

    ''' <summary>
    ''' The byte that brings the sum of Bytes to 0 modulo 256.
    ''' </summary>
    Private Shared Function Lrc(Bytes As IEnumerable(Of Byte)) As Byte
        Return CByte((256 - Bytes.Sum(Function(x) CInt(x)) Mod 256) Mod 256)
    End Function
End Class
