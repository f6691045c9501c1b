''' <summary>
''' LK3000 on the stand-in sensor. The driver polls for its replies; its line's pump raises DataReceived
''' as on Windows, whose handler must leave a command's reply to the command.
''' </summary>
Public Class LK3000Tests
    Implements IDisposable
    Private ReadOnly Sensor As New LK3000(4)
    Private ReadOnly Line As New SerialLine(Sensor, True)
    Private ReadOnly Device As New LK3000Sensor(Line) With {.Measured = {1.25, -0.5}}
    Private Out1, Out2 As Double

    Public Sub New()
        ' Commands are refused with 命令错误 while PLCRun is False (see the last test), so each test
        ' starts with it True.
        PlcMemory.PLCRun = True
        Assert.True(Sensor.SerialPort_Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sensor.SerialPort_Close()
        Line.Dispose()
    End Sub

    <Fact>
    Public Sub ReadsBothOutputs()
        Assert.Equal("COM4", Sensor.PortName)
        Assert.Equal(LK3000.ErrType.成功, Sensor.Read_Value(Out1, Out2))
        Assert.Equal({1.25, -0.5}, {Out1, Out2})
    End Sub

    <Fact>
    Public Sub ReadsOutput1()
        ' Repeated reads would fail if the DataReceived handler took a reply meant for the polling
        ' command.
        For i = 1 To 20
            Assert.Equal(LK3000.ErrType.成功, Sensor.Read_Value(Out1))
            Assert.Equal(1.25, Out1)
        Next
    End Sub

    <Fact>
    Public Sub ZeroShiftsLaterReadings()
        Assert.Equal(LK3000.ErrType.成功, Sensor.Zero(True))
        Device.Measured(0) = 1.5
        Assert.Equal(LK3000.ErrType.成功, Sensor.Zero(False))
        Device.Measured(1) = 0.25
        Assert.Equal(LK3000.ErrType.成功, Sensor.Read_Value(Out1, Out2))
        ' Both outputs are offset by the values measured at Zero(True): 1.5 - 1.25 = 0.25 and 0.25
        ' - (-0.5) = 0.75.
        Assert.Equal({0.25, 0.75}, {Out1, Out2})
    End Sub

    <Fact>
    Public Sub ErrReplyComesBackAsItsErrType()
        Device.Outputs = 1
        ' With only one output, the two-output request draws an error reply, which comes back as
        ' this ErrType.
        Assert.Equal(LK3000.ErrType.无效参数错误, Sensor.Read_Value(Out1, Out2))
    End Sub

    <Fact>
    Public Sub NoAnswerTimesOut()
        Dim mute As New LK3000(5)
        Using New SerialLine(mute)
            Assert.True(mute.SerialPort_Open())
            Assert.Equal(LK3000.ErrType.超时错误, mute.Read_Value(Out1))
            mute.SerialPort_Close()
        End Using
    End Sub

    <Fact>
    Public Sub RefusesWhileThePlcIsStopped()
        PlcMemory.PLCRun = False
        Assert.Equal(LK3000.ErrType.命令错误, Sensor.Zero(True))
        PlcMemory.PLCRun = True
        ' Setting PLCRun back lets commands through again on the same port.
        Assert.Equal(LK3000.ErrType.成功, Sensor.Read_Value(Out1))
        Assert.Equal(1.25, Out1)
    End Sub
End Class
