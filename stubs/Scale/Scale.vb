' Stand-in for the scale on a serial line. It keeps a 32-bit value for each function 0 to 22 and
' answers a read frame (3F address function XOR 23) with the function's value, and a write frame
' (3D address function four value bytes XOR 23) by storing the value and answering it back. Answers
' are 9 bytes: header, address, function, the value most significant byte first, XOR, 23. A frame
' whose XOR byte, terminator or function is wrong gets no answer.
Public Class Scale
    ''' <summary>
    ''' The functions' values, by function number.
    ''' </summary>
    Public Values(22) As Integer
    Private ReadOnly Line As SerialLine
    Private ReadOnly Input As New List(Of Byte)

    Public Sub New(Line As SerialLine)
        Me.Line = Line
        AddHandler Line.Received, AddressOf Receive
    End Sub

    Private Sub Receive(Bytes As Byte())
        Input.AddRange(Bytes)
        Do While Input.Count > 0
            Dim length = If(Input(0) = &H3F, 5, If(Input(0) = &H3D, 9, 1))
            If Input.Count < length Then Exit Do
            Dim frame = Input.GetRange(0, length).ToArray()
            Input.RemoveRange(0, length)
            If length = 1 OrElse frame(length - 1) <> &H23 OrElse frame(length - 2) <> Check(frame) OrElse frame(2) > 22 Then Continue Do
            If length = 9 Then Values(frame(2)) = BitConverter.ToInt32(frame.Skip(3).Take(4).Reverse().ToArray(), 0)
            Dim reply = frame.Take(3).Concat(BitConverter.GetBytes(Values(frame(2))).Reverse()).Concat(New Byte() {0, &H23}).ToArray()
            reply(7) = Check(reply)
            Line.Send(reply)
        Loop
    End Sub

    ''' <summary>
    ''' The XOR of every byte but the last two.
    ''' </summary>
    Private Shared Function Check(Frame As Byte()) As Byte
        Return Frame.Take(Frame.Length - 2).Aggregate(CByte(0), Function(a, b) a Xor b)
    End Function
End Class
