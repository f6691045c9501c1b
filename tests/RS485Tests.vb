''' <summary>
''' RS485 on its line from the settings file, with a stand-in temperature controller at address 1 and
''' the stand-in scale as the force gauge; the line's pump raises DataReceived.
''' </summary>
Public Class RS485Tests
    Implements IDisposable
    ''' <summary>
    ''' The port name is read from the "SetUp" section's COM key in the settings file.
    ''' </summary>
    Private ReadOnly Port As New RS485 With {.PortName = "COM" & GetINI("SetUp", "COM", "", App.配置文件)}
    Private ReadOnly Line As New SerialLine(Port, True)
    Private ReadOnly Controller As New DTC(Line)
    Private ReadOnly Gauge As New Scale(Line)
    Private Value As Integer

    Public Sub New()
        PlcMemory.PLCRun = True
        RS485.DTC_Count = 1
        RS485.ST03D_Count = 1
        ' Both device counts are 1 before Init, since Init fails when both are 0 (see the first
        ' test).
        Assert.True(Port.Init())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Port.SerialPort_Close()
        Line.Dispose()
    End Sub

    <Fact>
    Public Sub InitTakesThePortFromTheIniAndSizesTheArrays()
        Dim ini = IO.Path.GetTempFileName(), saved = App.配置文件
        IO.File.WriteAllText(ini, "[SetUp]" & vbLf & "COM=8" & vbLf)
        Dim fresh As New RS485
        ' fresh is created before the settings file is switched, and still reports COM8, so the
        ' port name is read at Init.
        App.配置文件 = ini
        Try
            ' A line over a COM8 serial port lets Init open it.
            Using New SerialLine(New IO.Ports.SerialPort("COM8"))
                RS485.DTC_Count = 0
                RS485.ST03D_Count = 0
                Assert.False(fresh.Init())
                RS485.DTC_Count = 2
                RS485.ST03D_Count = 3
                Assert.True(fresh.Init())
                Assert.Equal("COM8", fresh.PortName)
                Assert.True(fresh.IsOpen)
                ' SV is sized by DTC_Count, and ST03D_Scale gets one 1.0 per ST03D_Count.
                Assert.Equal(2, fresh.SV.Length)
                Assert.Equal({1.0, 1.0, 1.0}, fresh.ST03D_Scale)
                fresh.SerialPort_Close()
            End Using
        Finally
            App.配置文件 = saved
            ' The settings path is restored and the temporary file deleted even when an assertion
            ' fails.
            IO.File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub ReadsOneRegisterOrTwoAsA32BitValue()
        Controller.Registers(RS485.Command_Addr.PV) = 253
        Controller.Registers(RS485.Command_Addr.SV) = 1
        Assert.True(Port.Read_Data(1, RS485.Command_Addr.PV, Value, True))
        Assert.Equal(253, Value)
        Assert.True(Port.Read_Data(1, RS485.Command_Addr.PV, Value, False))
        ' The 32-bit read puts a second register in the high word: (1 << 16) Or 253 = &H100FD.
        ' That high word equals the 1 held by SV.
        Assert.Equal(&H100FD, Value)
        ' Without the fourth argument, the single-register result 1 comes back.
        Assert.True(Port.Read_Data(1, RS485.Command_Addr.SV, Value))
        Assert.Equal(1, Value)
        Assert.False(RS485.ALM)
    End Sub

    <Fact>
    Public Sub AWrittenSetValueIsReadBack()
        Assert.True(Port.Write_Data(1, RS485.Command_Addr.SV, 250))
        Assert.True(Port.Read_Data(1, RS485.Command_Addr.SV, Value, True))
        Assert.Equal(250, Value)
    End Sub

    <Fact>
    Public Sub ACoilWriteSwitchesTheCoil()
        Assert.True(Port.Write_Data_Bit(1, RS485.Command_Addr.控制执行停止, RS485.Bit_OnOff.ToOn))
        Assert.True(Controller.Coils(RS485.Command_Addr.控制执行停止))
        ' The result of this switch back is not asserted; only the coil's state is checked.
        Port.Write_Data_Bit(1, RS485.Command_Addr.控制执行停止, RS485.Bit_OnOff.To_Off)
        Assert.False(Controller.Coils(RS485.Command_Addr.控制执行停止))
    End Sub

    <Fact>
    Public Sub AReplyWithABadChecksumIsRefused()
        Controller.Registers(RS485.Command_Addr.PV) = 253
        Controller.BadChecksum = True
        Value = 7
        Assert.False(Port.Read_Data(1, RS485.Command_Addr.PV, Value, True))
        ' A refused reply leaves Value at the 7 set before the call.
        Assert.Equal(7, Value)
    End Sub

    <Fact>
    Public Sub NoControllerAtTheAddressTimesOutWithALM()
        Assert.False(Port.Read_Data(5, RS485.Command_Addr.PV, Value, True))
        Assert.True(RS485.ALM)
    End Sub

    <Fact>
    Public Sub AForceGaugeValueSetIsReadBack()
        Value = 500
        Assert.True(Port.SetData(1, RS485.Command_FUN.零点值, Value))
        Value = 0
        Assert.True(Port.GetData(1, RS485.Command_FUN.零点值, Value))
        Assert.Equal(500, Value)
        Assert.False(RS485.ALM)
    End Sub
End Class
