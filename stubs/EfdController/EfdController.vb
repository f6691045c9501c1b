' Stand-in for the EFD pulse valve controller on a serial line. It answers each command line from
' its own settings: SETUP, HEATERSTATUS and ERR? with reports whose values sit in fixed columns, a
' set command (n MODE, a count, nON, nOFF, nPOWER, nPWR, nHEATER, nC, nPQ, nCV, nUS, nUP) by taking
' the value and echoing the command, with the new state for the on/off and mode ones. Every answer
' ends with the IO> prompt; a line it can't take answers ERR.
Public Class EfdController
    Public Mode As Integer = 1
    Public Power, Valve, Heater As Boolean
    ''' <summary>
    ''' Valve open and closed times in ms.
    ''' </summary>
    Public OnTime As Double = 1, OffTime As Double = 2
    Public DispenseCount As Integer = 1, OpenNumber As Integer = 1, CloseNumber As Integer = 1
    Public Stroke As Integer = 100, CloseVoltage As Integer = 80
    ''' <summary>
    ''' Ramp times in µs.
    ''' </summary>
    Public OpenRamp As Integer = 100, CloseRamp As Integer = 100
    Public Shots As Long
    ''' <summary>
    ''' Heater set point and the temperatures it measures, °C.
    ''' </summary>
    Public SetTemp As Double = 30, Temp As Double = 25, ManifoldTemp As Double = 25
    Public Alarm As String = "NONE"

    Private Shared ReadOnly Modes As String() = {"", "TIMED", "PURGE", "CONTINUOS"}
    Private ReadOnly Line As SerialLine

    Public Sub New(Line As SerialLine)
        Me.Line = Line
        AddHandler Line.ReceivedText, AddressOf Receive
    End Sub

    Private Sub Receive(Text As String)
        Dim command = Text.Trim()
        If command <> "" Then Line.Send(vbCrLf & Answer(command) & vbCrLf & "IO>")
    End Sub

    Private Function Answer(Command As String) As String
        Select Case Command
            Case "SETUP"
                Return String.Join(vbCrLf, "PWR : " & If(Power, 1, 0), "MODE : " & Modes(Mode), "VALVE : " & OnOff(Valve),
                    Field("CLOSE NUMBER", 15, 1, CloseNumber), Field("OPEN NUMNBER", 15, 1, OpenNumber),
                    Field("ON : ", 7, 7, OnTime.ToString("0.000")), Field("CYCLE : ", 7, 7, (OnTime + OffTime).ToString("0.000")),
                    Field("DISPENSE COUNT", 7, 4, DispenseCount.ToString("0000")), Field("STROKE", 15, 4, Stroke),
                    Field("CLOSE RAMP TIME", 15, 7, (CloseRamp / 1000).ToString("0.000")),
                    Field("OPEN RAMP TIME", 15, 7, (OpenRamp / 1000).ToString("0.000")),
                    Field("CLOSE VOLTAGE", 15, 3, CloseVoltage), Field("SHOTS COUNT", 15, 10, Shots))
            Case "HEATERSTATUS"
                Return String.Join(vbCrLf, "HEATER : " & OnOff(Heater), Field("SET TEMP : ", 6, 5, SetTemp.ToString("0.0")),
                    Field("CURRENT TEMP : ", 6, 5, Temp.ToString("0.0")), Field("MANIFOLD TEMP", 8, 5, ManifoldTemp.ToString("0.0")))
            Case "ERR?"
                Return "ALARM : " & Alarm
        End Select
        For Each suffix In {" MODE", "POWER", "PWR", "HEATER", "OFF", "ON", "PQ", "CV", "US", "UP", "C", ""}
            Dim value As Double
            If Not Command.EndsWith(suffix) OrElse Not Double.TryParse(Command.Substring(0, Command.Length - suffix.Length), value) Then Continue For
            Select Case suffix
                Case " MODE"
                    If value < 1 OrElse value > 3 Then Exit For
                    Mode = CInt(value)
                    Return Command & " " & Modes(Mode)
                Case "POWER"
                    Valve = value <> 0
                    Return Command & " " & OnOff(Valve)
                Case "PWR"
                    Power = value <> 0
                    Return Command & " " & OnOff(Power)
                Case "HEATER"
                    ' 2 only reads the heater's state.
                    If value < 2 Then Heater = value <> 0
                    Return Command & " " & OnOff(Heater)
                Case "OFF" : OffTime = value
                Case "ON" : OnTime = value
                Case "PQ" : Stroke = CInt(value)
                Case "CV" : CloseVoltage = CInt(value)
                Case "US" : OpenRamp = CInt(value)
                Case "UP" : CloseRamp = CInt(value)
                Case "C" : SetTemp = value
                Case "" : DispenseCount = CInt(value)
            End Select
            Return Command
        Next
        Return "ERR"
    End Function

    Private Shared Function OnOff(Value As Boolean) As String
        Return If(Value, "ON", "OFF")
    End Function

    ''' <summary>
    ''' A report line with Value right-aligned in Width columns from Column: its label goes before it
    ''' where the label fits, else after it.
    ''' </summary>
    Private Shared Function Field(Label As String, Column As Integer, Width As Integer, Value As Object) As String
        If Label.TrimEnd().Length <= Column Then Return Label.TrimEnd().PadRight(Column) & CStr(Value).PadLeft(Width)
        Return Space(Column) & CStr(Value).PadLeft(Width) & " " & Label
    End Function
End Class
