''' <summary>
''' ScaleSerialPort on the stand-in scale, over a serial line whose pump raises DataReceived.
''' </summary>
Public Class ScaleSerialPortTests
    Implements IDisposable
    Private ReadOnly Port As New ScaleSerialPort
    Private ReadOnly Line As New SerialLine(Port, True)
    Private ReadOnly Device As New Scale(Line)
    Private Value As Integer

    Public Sub New()
        PlcMemory.PLCRun = True
        Assert.True(Port.SerialPort_Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Port.SerialPort_Close()
        Line.Dispose()
    End Sub

    <Fact>
    Public Sub GetDataReadsWhatSetDataWrote()
        Value = 300
        Assert.True(Port.SetData(ScaleSerialPort.Command_FUN.第1点设定值, Value))
        Value = 0
        ' Value is zeroed first, so the 300 can only come back from the device.
        Assert.True(Port.GetData(ScaleSerialPort.Command_FUN.第1点设定值, Value))
        Assert.Equal(300, Value)
        Assert.False(Port.ALM)
    End Sub

    <Fact>
    Public Sub SimulationAnswersZeroWithoutThePort()
        Dim simulated As New ScaleSerialPort With {.PortName = "COM9"}
        ' Simulation is shared, so Finally turns it off again for the other tests.
        ScaleSerialPort.Simulation = True
        Try
            Assert.True(simulated.SerialPort_Open())
            Value = 5
            Assert.True(simulated.GetData(ScaleSerialPort.Command_FUN.测量值, Value))
            ' In simulation the read succeeds and gives 0 without opening the port, as IsOpen
            ' False shows.
            Assert.Equal(0, Value)
            Assert.False(simulated.IsOpen)
        Finally
            ScaleSerialPort.Simulation = False
        End Try
    End Sub

    <Fact>
    Public Sub NoReplySetsAlarm()
        Dim mute As New ScaleSerialPort With {.PortName = "COM2"}
        Using New SerialLine(mute, True)
            Assert.True(mute.SerialPort_Open())
            Assert.False(mute.GetData(ScaleSerialPort.Command_FUN.测量值, Value))
            Assert.True(mute.ALM)
            mute.SerialPort_Close()
        End Using
    End Sub
End Class
