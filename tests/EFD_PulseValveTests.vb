''' <summary>
''' EFD_PulseValve on the stand-in valve controller, over a serial line whose pump raises DataReceived.
''' </summary>
Public Class EFD_PulseValveTests
    Implements IDisposable
    Private ReadOnly Valve As New EFD_PulseValve(3)
    Private ReadOnly Line As New SerialLine(Valve, True)
    Private ReadOnly Controller As New EfdController(Line) With {.Mode = 2, .Power = True, .OnTime = 0.5, .OffTime = 1.5,
        .Stroke = 250, .Shots = 1234, .Heater = True, .SetTemp = 35, .Temp = 34.5, .ManifoldTemp = 33}

    Public Sub New()
        ' The port is opened for each test here, and Dispose closes the valve before disposing its
        ' line.
        Assert.True(Valve.SerialPort_Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Valve.SerialPort_Close()
        Line.Dispose()
    End Sub

    <Fact>
    Public Sub InitReadsValveAndHeaterStatus()
        Assert.True(Valve.Init())
        Assert.Equal(EFD_PulseValve.ModeType.Purege, Valve.Mode)
        Assert.True(Valve.PowerON)
        Assert.Equal({0.5, 2, 1.5, 500}, {Valve.ON_Time, Valve.Cycle, Valve.OFF_Time, Valve.Frequency})
        Assert.Equal(250US, Valve.Stroke)
        Assert.Equal(1234UI, Valve.ShotsCount)
        Assert.Equal(EFD_PulseValve.HeaterStatusType.使能, Valve.HeaterStatus)
        Assert.Equal({35, 34.5, 33}, {Valve.TemperatureSV, Valve.Temperature, Valve.StackTemperature})
        Assert.False(Valve.ALM)
    End Sub

    <Fact>
    Public Sub SettingsShowInTheNextStatus()
        Assert.True(Valve.SetMode(EFD_PulseValve.ModeType.Continuous))
        Assert.True(Valve.SetOFF_Time(1.05))
        Assert.True(Valve.SetHeaterTem(40.3))
        ' The fields are zeroed so that the assertions below can pass only if Init rereads them
        ' from the controller.
        Valve.Mode = 0 : Valve.OFF_Time = 0 : Valve.TemperatureSV = 0
        Assert.True(Valve.Init())
        Assert.Equal(EFD_PulseValve.ModeType.Continuous, Valve.Mode)
        Assert.Equal({1.05, 40.3}, {Valve.OFF_Time, Valve.TemperatureSV})
    End Sub

    <Fact>
    Public Sub ReadyAlarmReadsTheControllersAlarm()
        Controller.Alarm = "LOW PRESSURE"
        Dim alarm = ""
        ' ReadyAlarm fills alarm through its ByRef argument.
        Assert.True(Valve.ReadyAlarm(alarm))
        Assert.Contains("LOW PRESSURE", alarm)
    End Sub

    <Fact>
    Public Sub AnErrorAnswerIsAskedAgain()
        ' The queue answers the first request with "ERR" and the repeated one with a valid status.
        ' The handler replies only to nonblank text and frames each answer with CR LF and the
        ' "IO>" prompt.
        Dim asked As New EFD_PulseValve(4), answers As New Queue(Of String)({"ERR", "3 MODE CONTINUOS"})
        Using line As New SerialLine(asked, True)
            AddHandler line.ReceivedText, Sub(text) If text.Trim() <> "" AndAlso answers.Count > 0 Then line.Send(vbCrLf & answers.Dequeue() & vbCrLf & "IO>")
            Assert.True(asked.SerialPort_Open())
            ' SetMode succeeds only because the request is sent again after the "ERR" answer, and
            ' ALM stays False.
            Assert.True(asked.SetMode(EFD_PulseValve.ModeType.Continuous))
            Assert.False(asked.ALM)
            asked.SerialPort_Close()
        End Using
    End Sub

    <Fact>
    Public Sub NoAnswerGivesFalseAndAlarm()
        Dim mute As New EFD_PulseValve(4)
        Using New SerialLine(mute, True)
            Assert.True(mute.SerialPort_Open())
            Assert.False(mute.Init())
            Assert.True(mute.ALM)
            mute.SerialPort_Close()
        End Using
    End Sub
End Class
