' Main window of the PLC host: it shows engine, axis and timing status and a blinking run
' indicator, refreshed by Timer1, and sits in the tray while minimized. Each tick stops Timer1
' first and restarts it in Finally, so ticks never overlap, and a tick stops restarting once
' CloseP is set. CloseP is shared by CloseProgram, the FormClosing handler and the tick: it marks
' a close that needs no confirmation, and it is cleared again when a close is refused. Closing is
' refused while any of Auto(0) to Auto(9) is True.
Imports Microsoft.Extensions.Logging
Imports Garretor.Logging
Imports System.ComponentModel
Imports System.Reflection
Imports Garretor.Core
Imports DSCOMM
Partial Public Class MainForm
    ''' <summary>
    ''' Created on first read of Logger and cached here, so later reads reuse the same logger.
    ''' </summary>
    Private _logger As Microsoft.Extensions.Logging.ILogger
    Protected ReadOnly Property Logger() As Microsoft.Extensions.Logging.ILogger
        Get
            If _logger Is Nothing Then
                _logger = LoggerFactory.Instance.CreateLogger(Of MainForm)()
            End If
            Return _logger
        End Get
    End Property

    ''' <summary>
    ''' SetEnvironmentVariable runs before InitializeComponent. The handler keeps the form's text in
    ''' step with later language changes.
    ''' </summary>
    Sub New()
        SetEnvironmentVariable("MMCPath")
        InitializeComponent()
        AddHandler Language.FormLanguageChange, AddressOf OnFormLanguageChange
    End Sub

    <Browsable(True), Localizable(True), Category("PLC"), Description("任务栏显示文本")>
    Public Property NotifyIconText() As String
        Get
            Return NotifyIcon1.Text
        End Get
        Set(value As String)
            NotifyIcon1.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Re-applies the texts of every control on the form. It skips the designer, where SetLanguage
    ''' would alter design-time text.
    ''' </summary>
    Private Sub OnFormLanguageChange(OldLanguage As Language.LanguageEnum, NewLanguage As Language.LanguageEnum)
        If DesignMode Then Exit Sub
        SetLanguage(Me)
    End Sub
    ''' <summary>
    ''' True when the close comes from CloseProgram. FormClosing then skips the Yes/No question, and
    ''' the tick handler stops restarting Timer1.
    ''' </summary>
    Private CloseP As Boolean
    ''' <summary>
    ''' The tree of the PLC's parts, shown in GroupBox3.
    ''' </summary>
    Public TreeView1 As New TreeView
    ''' <summary>
    ''' Texts are re-applied only for English. For any other language the form keeps the designer's
    ''' text. Timer1 starts last, so the first tick finds TreeView1 already placed in GroupBox3.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DesignMode Then Exit Sub
        Select Case SysLanguage
            Case Language.LanguageEnum.英文

                SetLanguage(Me)
                CurrentLanguage = SysLanguage
        End Select

        Me.Text = VersionStr()
        GroupBox3.Controls.Add(TreeView1)
        TreeView1.Dock = DockStyle.Fill
        TreeView1.BackColor = System.Drawing.Color.Black
        TreeView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        TreeView1.ForeColor = System.Drawing.Color.White
        TreeView1.ImageList = ImageList1

        TreeView1.LineColor = System.Drawing.Color.White

        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Both branches use the same logic and differ only in message language. A running slot cancels
    ''' the close and clears CloseP. Otherwise a close that does not come from CloseProgram needs a
    ''' Yes answer. Only when the close goes ahead is the form hidden and polling stopped, before
    ''' Colse runs.
    ''' </summary>
    Private Sub PLCForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Select Case SysLanguage
            Case Language.LanguageEnum.英文

                ' Checks slots 0 through 9. The first True one blocks the close.
                For i = 0 To 9
                    If Auto(i) Then
                        MsgBox("Program is running,can not be closed.", , "Notice")

                        e.Cancel = True
                        CloseP = False
                        Exit Sub
                    End If
                Next
                If CloseP = False Then
                    If MsgBox("Are you sure want to exit?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Notice") = MsgBoxResult.No Then
                        e.Cancel = True
                        Exit Sub
                    End If
                End If

            Case Else
                For i = 0 To 9
                    If Auto(i) Then
                        MsgBox("程序正在运行，不能关闭程序.", , "提示")

                        e.Cancel = True
                        CloseP = False
                        Exit Sub
                    End If
                Next
                If CloseP = False Then
                    If MsgBox("程序是否真的需要退出", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "提示") = MsgBoxResult.No Then
                        e.Cancel = True
                        Exit Sub
                    End If
                End If

        End Select

        ' Runs only when the close was not cancelled above.
        Visible = False
        Timer1.Stop()
        St.Stop()
        Colse()
    End Sub
    ''' <summary>
    ''' Hides the taskbar button while the form is minimized and shows it again otherwise. The tray
    ''' icon then stands in for the minimized window.
    ''' </summary>
    Private Sub MainForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        If DesignMode Then Exit Sub
        If ShowInTaskbar = False AndAlso
            WindowState <> System.Windows.Forms.FormWindowState.Minimized Then
            ShowInTaskbar = True
        End If
        If ShowInTaskbar = True AndAlso
            WindowState = System.Windows.Forms.FormWindowState.Minimized Then
            ShowInTaskbar = False
        End If


    End Sub

    ''' <summary>
    ''' Stopping Timer1 first means a slow tick, or a modal message box from the Catch, cannot be
    ''' re-entered by the next tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try

            Timer1.Stop()

            SyncLanguage()

            ' Status fields are read only while Runing() is True. Each field is written only when
            ' its text or colour differs, so unchanged labels are not redrawn every tick.
            If Runing() Then

                ' The tray icon becomes visible on the first tick that sees Runing() True, and
                ' this code never hides it again.
                If NotifyIcon1.Visible = False Then
                    NotifyIcon1.Visible = True
                End If

                ' Colours for the card engine: Running is yellow and Communicating is light green.
                ' The axis status below uses the reverse pairing.
                Select Case Wmx_Card.EngineStatus.State
                    Case WMX3ApiCLR.EngineState.Idle, WMX3ApiCLR.EngineState.Shutdown, WMX3ApiCLR.EngineState.Unknown
                        If (Me.EngineStatus.ForeColor <> System.Drawing.Color.Gray) Then Me.EngineStatus.ForeColor = System.Drawing.Color.Gray
                    Case WMX3ApiCLR.EngineState.Running
                        If (Me.EngineStatus.ForeColor <> System.Drawing.Color.Yellow) Then Me.EngineStatus.ForeColor = System.Drawing.Color.Yellow
                    Case WMX3ApiCLR.EngineState.Communicating
                        If (Me.EngineStatus.ForeColor <> System.Drawing.Color.LightGreen) Then Me.EngineStatus.ForeColor = System.Drawing.Color.LightGreen

                End Select
                Select Case Wmx_Axis.AxisStatus.EngineState
                    Case WMX3ApiCLR.EngineState.Idle, WMX3ApiCLR.EngineState.Shutdown, WMX3ApiCLR.EngineState.Unknown
                        If (Me.CommunicatStatus.ForeColor <> System.Drawing.Color.Gray) Then Me.CommunicatStatus.ForeColor = System.Drawing.Color.Gray
                    Case WMX3ApiCLR.EngineState.Running
                        If (Me.CommunicatStatus.ForeColor <> System.Drawing.Color.LightGreen) Then Me.CommunicatStatus.ForeColor = System.Drawing.Color.LightGreen
                    Case WMX3ApiCLR.EngineState.Communicating
                        If (Me.CommunicatStatus.ForeColor <> System.Drawing.Color.Yellow) Then Me.CommunicatStatus.ForeColor = System.Drawing.Color.Yellow
                End Select


                ' The label colour follows the EmergencyStop flag, while its text shows
                ' EmergencyStopLevel.
                If Wmx_Axis.AxisStatus.EmergencyStop = True Then
                    If (Me.EmergencyStop.ForeColor <> System.Drawing.Color.Red) Then Me.EmergencyStop.ForeColor = System.Drawing.Color.Red
                Else
                    If (Me.EmergencyStop.ForeColor <> System.Drawing.Color.LightGreen) Then Me.EmergencyStop.ForeColor = System.Drawing.Color.LightGreen
                End If
                If EngineStatus.Text <> Wmx_Card.EngineStatus.State.ToString Then
                    EngineStatus.Text = Wmx_Card.EngineStatus.State.ToString
                End If
                If CommunicatStatus.Text <> Wmx_Axis.AxisStatus.EngineState.ToString Then
                    CommunicatStatus.Text = Wmx_Axis.AxisStatus.EngineState.ToString
                End If
                If NumOfInterrupts.Text <> Wmx_Axis.AxisStatus.NumOfInterrupts.ToString Then
                    NumOfInterrupts.Text = Wmx_Axis.AxisStatus.NumOfInterrupts.ToString
                End If
                If EmergencyStop.Text <> Wmx_Axis.AxisStatus.EmergencyStopLevel.ToString Then
                    EmergencyStop.Text = Wmx_Axis.AxisStatus.EmergencyStopLevel.ToString
                End If


                ' Only element 0 of the cycle time and cycle counter arrays is shown.
                If CycleTimeMilliseconds1.Text <> Module1.Format(Wmx_Axis.AxisStatus.CycleTimeMilliseconds(0), 3) & "毫秒" Then
                    CycleTimeMilliseconds1.Text = Module1.Format(Wmx_Axis.AxisStatus.CycleTimeMilliseconds(0), 3) & "毫秒"
                End If
                If CycleCounter1.Text <> Wmx_Axis.AxisStatus.CycleCounter(0).ToString Then
                    CycleCounter1.Text = Wmx_Axis.AxisStatus.CycleCounter(0).ToString
                End If

                If RunTime.Text <> PlcMemory.DoWork.RunTime.ToString & "毫秒" Then
                    RunTime.Text = PlcMemory.DoWork.RunTime.ToString & "毫秒"
                End If
                If RealTime.Text <> PlcMemory.DoWork.RealTime.ToString & "毫秒" Then
                    RealTime.Text = PlcMemory.DoWork.RealTime.ToString & "毫秒"
                End If


                If Counter.Text <> St.Elapsed.ToString Then
                    Counter.Text = St.Elapsed.ToString
                End If
            End If
            ' While running, RunStates follows Pulse_500ms: green when it is True and black when
            ' it is False, so it blinks. When not running, it is steady red.
            If Runing() Then
                If Pulse_500ms Then
                    If RunStates.BackColor <> Color.Green Then

                        RunStates.BackColor = Color.Green
                    End If

                Else
                    If RunStates.BackColor <> Color.Black Then

                        RunStates.BackColor = Color.Black

                    End If
                End If
            Else
                If RunStates.BackColor <> Color.Red Then
                    RunStates.BackColor = Color.Red

                End If
            End If
        Catch ex As Exception
            Logger.LogError(ex, "更新主画面时")
            MsgBox(ex.ToString)
        Finally
            ' When SaveBase(ProgramNum) is set, the flag is cleared and the form closes, so the
            ' close request is handled once. A close refused while a program runs leaves CloseP
            ' False and the form open, and the timer goes on.
            If SaveBase(ProgramNum) Then
                SaveBase(ProgramNum) = False
                CloseProgram()
            End If
            If Not CloseP Then Timer1.Start()

        End Try

    End Sub
    ''' <summary>
    ''' Setting CloseP before Close lets FormClosing skip the Yes/No question. The running-program
    ''' check still applies.
    ''' </summary>
    Public Sub CloseProgram()
        CloseP = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Double-clicking the tray icon toggles between minimized and normal. On restore the whole
    ''' tree is expanded.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Select Case WindowState
            Case System.Windows.Forms.FormWindowState.Minimized

                WindowState = System.Windows.Forms.FormWindowState.Normal
                TreeView1.ExpandAll()
            Case Else
                WindowState = System.Windows.Forms.FormWindowState.Minimized
        End Select

    End Sub

    ''' <summary>
    ''' Restores and expands the tree when minimized. Otherwise it only gives focus to the form.
    ''' </summary>
    Private Sub 显示窗口ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 显示窗口ToolStripMenuItem.Click
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            TreeView1.ExpandAll()
        Else
            Me.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Goes through FormClosing with CloseP unset, so the user is asked to confirm.
    ''' </summary>
    Private Sub 退出程序ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 退出程序ToolStripMenuItem.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' 获取PLC版本
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function VersionStr() As String
        ' Stays empty when the informational version is Nothing. Both language branches build the
        ' same text: the entry assembly's title, then "版本号:", then the informational version.
        Dim strVersion As String = ""
        If Not System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute).InformationalVersion Is Nothing Then
            Select Case SysLanguage
                Case Language.LanguageEnum.英文

                    strVersion = System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of AssemblyTitleAttribute).Title & String.Format("版本号:" & System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute).InformationalVersion)

                Case Else
                    strVersion = System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of AssemblyTitleAttribute).Title & String.Format("版本号:" & System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute).InformationalVersion)


            End Select
        End If
        Return strVersion
    End Function

End Class
