Imports System.Reflection

''' <summary>
''' Each test starts the whole program through Program.Start and ends by stopping it or waiting
''' until it has closed.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub CloseIsRefusedWhileAProgramRuns()
        Dim form = Program.Start()
        ' Auto(0) makes Runing report True, so the close request below is answered with a message
        ' box instead of closing.
        PlcMemory.Auto(0) = True
        Try
            form.BeginInvoke(Sub() form.Close())
            Program.Answer("OK")
            Threading.Thread.Sleep(200)
            Assert.True(Program.IsOpen())
            Assert.True(PlcMemory.Runing())
            ' While the program is still running, the close request from another program also
            ' brings up a box. After OK, the counter text changes.
            PlcMemory.SaveBase(PlcMemory.ProgramNum) = True
            Program.Answer("OK")
            Dim shown = form.Invoke(Function() form.Counter.Text)
            Program.WaitFor(Function() form.Invoke(Function() form.Counter.Text) <> shown)
        Finally
            ' Auto(0) is cleared before StopProgram, which otherwise would find a program still
            ' running.
            PlcMemory.Auto(0) = False
            Program.StopProgram(form)
        End Try
    End Sub

    <Fact>
    Public Sub RunLightTurnsRedWhenTheScanStops()
        Dim form = Program.Start()
        Try
            ' Stopping DoWork halts the scan, and the run light turns red.
            PlcMemory.DoWork.Stop()
            Program.WaitFor(Function() form.Invoke(Function() form.RunStates.BackColor = Drawing.Color.Red))
        Finally
            Program.StopProgram(form)
        End Try
    End Sub

    <Fact>
    Public Sub AnotherProgramClosesItWithoutAQuestion()
        Dim form = Program.Start()
        ' No box is answered here: the window closes on its own, SaveBase is reset to False and no
        ' form stays open.
        PlcMemory.SaveBase(PlcMemory.ProgramNum) = True
        Program.WaitFor(Function() Not Program.IsOpen())
        Assert.False(PlcMemory.SaveBase(PlcMemory.ProgramNum))
        Assert.False(PlcMemory.Runing())
        Assert.False(Application.OpenForms.OfType(Of Form).Any())
    End Sub

    <Fact>
    Public Sub ExitFromTheTrayMenuAsksFirst()
        Dim form = Program.Start()
        ' BeginInvoke is used because Invoke would wait for the modal box, which only Answer on
        ' this thread can close.
        form.BeginInvoke(Sub() form.退出程序ToolStripMenuItem.PerformClick())
        Program.Answer("No")
        Threading.Thread.Sleep(200)
        Assert.True(Program.IsOpen())
        form.BeginInvoke(Sub() form.退出程序ToolStripMenuItem.PerformClick())
        Program.Answer("Yes")
        Program.WaitFor(Function() Not Program.IsOpen())
        Assert.False(PlcMemory.Runing())
        ' Confirming the exit also shuts down the motion engine.
        Assert.Equal(WMX3ApiCLR.EngineState.Shutdown, Wmx_Card.EngineStatus.State)
    End Sub

    <Fact>
    Public Sub DoubleClickOnTheTrayIconRestoresTheWindow()
        Dim form = Program.Start()
        ' OnMouseDoubleClick is protected, so it is found by reflection and raised on the UI
        ' thread below.
        Dim raise = GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim click = New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)
        Try
            form.Invoke(Sub() raise.Invoke(form.NotifyIcon1, {click}))
            form.Invoke(Sub()
                            Assert.Equal(FormWindowState.Normal, form.WindowState)
                            Assert.True(form.ShowInTaskbar)
                        End Sub)
        Finally
            Program.StopProgram(form)
        End Try
    End Sub

    <Fact>
    Public Sub ChosenLanguageSwitchesTheTexts()
        Dim form = Program.Start()
        Try
            Language.SysLanguage = Language.LanguageEnum.英文
            Program.WaitFor(Function() form.Invoke(Function() form.Label1.Text = "Engine" AndAlso form.GroupBox1.Text = "Status"))
            Language.SysLanguage = Language.LanguageEnum.中文
            Program.WaitFor(Function() form.Invoke(Function() form.Label1.Text = "引擎状态" AndAlso form.GroupBox1.Text = "运行状态"))
        Finally
            ' The language is shared, so it is put back to 中文 even when a wait times out.
            Language.SysLanguage = Language.LanguageEnum.中文
            Program.StopProgram(form)
        End Try
    End Sub
End Class
