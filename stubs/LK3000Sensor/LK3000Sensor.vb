' Stand-in for the LK3000 displacement sensor on a serial line. It answers GETM,0 (output 1),
' GETM,1 (output 2) and GETM,2 (both) with what its heads measure less their zero, ZERO,0 and
' ZERO,1 by zeroing output 1 (ZEROM) or output 2 (ZEROD), and anything else with ERR,command,code:
' 0 for a command it doesn't know, 21 for a wrong parameter count, 22 for an output it doesn't have.
Public Class LK3000Sensor
    ''' <summary>
    ''' What the heads measure now, mm; Outputs is how many of them the sensor has (1 or 2).
    ''' </summary>
    Public Measured As Double() = {0, 0}
    Public Outputs As Integer = 2
    Private ReadOnly Zeros As Double() = {0, 0}
    Private ReadOnly Line As SerialLine

    Public Sub New(Line As SerialLine)
        Me.Line = Line
        AddHandler Line.ReceivedText, AddressOf Receive
    End Sub

    Private Sub Receive(Text As String)
        Dim command = Text.Trim()
        If command <> "" Then Line.Send(Answer(command) & vbCrLf)
    End Sub

    Private Function Answer(Command As String) As String
        Dim f = Command.Split(","c)
        Dim n As Integer
        If f(0) <> "GETM" AndAlso f(0) <> "ZERO" Then Return "ERR," & f(0) & ",0"
        If f.Length <> 2 OrElse Not Integer.TryParse(f(1), n) Then Return "ERR," & f(0) & ",21"
        If f(0) = "GETM" AndAlso n = 2 AndAlso Outputs = 2 Then Return "GETM," & Output(0) & "," & Output(1)
        If n < 0 OrElse n >= Outputs Then Return "ERR," & f(0) & ",22"
        If f(0) = "GETM" Then Return "GETM," & Output(n)
        Zeros(n) = Measured(n)
        Return If(n = 0, "ZEROM", "ZEROD")
    End Function

    Private Function Output(Index As Integer) As Double
        Return Math.Round(Measured(Index) - Zeros(Index), 4)
    End Function
End Class
