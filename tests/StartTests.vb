''' <summary>
''' Starts the whole program and checks it from outside on the form's UI thread through Invoke. The
''' counter is read once, then again after a 100 ms pause, to show that the scan keeps running.
''' StopProgram sits in Finally so that the engine stops even when an assertion fails, and the last
''' check confirms that it stopped.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub EachTrialCheckThrowsOnItsFirstCall()
        Assert.Equal({True, True, True}, Program.TrialChecks())
    End Sub

    <Fact>
    Public Sub MainShowsTheEngineAndTheScan()
        Dim form = Program.Start()
        Try
            Dim first = CLng(form.Invoke(Function() form.CycleCounter1.Text))
            Threading.Thread.Sleep(100)
            form.Invoke(Sub()
                            Assert.StartsWith("PLCAP版本号:1.0.0", form.Text)
                            Assert.Equal("Communicating", form.CommunicatStatus.Text)
                            Assert.Equal("Communicating", form.EngineStatus.Text)
                            Assert.True(CLng(form.CycleCounter1.Text) > first)
                            Assert.EndsWith("毫秒", form.RunTime.Text)
                            Assert.True(CDbl(form.RealTime.Text.Replace("毫秒", "")) > 0)
                        End Sub)
        Finally
            Program.StopProgram(form)
        End Try
        Assert.False(PlcMemory.Runing())
    End Sub
End Class
