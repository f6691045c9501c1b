Imports System.Threading

''' <summary>
''' Starts the program as Sub Main does, behind the trial checks, on a UI thread of its own.
''' </summary>
Public Module Program
    Private FirstCalls As Boolean()

    ''' <summary>
    ''' Calls each trial check once, the first time in this process, and tells which threw.
    ''' </summary>
    Public Function TrialChecks() As Boolean()
        If FirstCalls Is Nothing Then
            FirstCalls = {
                Throws(Sub() Global.Licensing.TrialGuard.Check()),
                Throws(Sub() Global.Expiration.ExpiryGuard.EnsureNotExpired()),
                Throws(Sub() Global.TrialExpiry.ExpiryGuard.CheckExpiry())}
        End If
        Return FirstCalls
    End Function

    Private Function Throws(Check As Action) As Boolean
        Try
            Check()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Runs the program's entry point, Sub Main, behind the checks, and returns its main window once
    ''' it shows.
    ''' </summary>
    Public Function Start() As MainForm
        TrialChecks()
        Dim ui As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(GetType(MainForm).Assembly.Location))
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Dim form = WaitFor(Function() Application.OpenForms.OfType(Of MainForm).FirstOrDefault(Function(f) f.IsHandleCreated))
        WaitFor(Function() form.Invoke(Function() form.Counter.Text <> ""))
        Return form
    End Function

    ''' <summary>
    ''' Polls until Value gives something other than Nothing or False, for at most 10 s.
    ''' </summary>
    Public Function WaitFor(Of T)(Value As Func(Of T)) As T
        Dim deadline = DateTime.Now.AddSeconds(10)
        Do
            Try
                Dim v = Value()
                If v IsNot Nothing AndAlso Not v.Equals(False) Then Return v
            Catch ex As Exception
            End Try
            If DateTime.Now > deadline Then Throw New TimeoutException("still waiting")
            Thread.Sleep(20)
        Loop
    End Function

    ''' <summary>
    ''' Waits for the program's message box and clicks its button Answer; returns the box's text.
    ''' </summary>
    Public Function Answer(ButtonText As String) As String
        Dim box = WaitFor(Function() Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
        Return CStr(box.Invoke(Function()
                                   box.Controls.OfType(Of Button).First(Function(b) b.Text = ButtonText).PerformClick()
                                   Return box.Controls.OfType(Of Label).Select(Function(l) l.Text).FirstOrDefault()
                               End Function))
    End Function

    ''' <summary>
    ''' True while the main window is open.
    ''' </summary>
    Public Function IsOpen() As Boolean
        Return Application.OpenForms.OfType(Of MainForm).Any()
    End Function

    ''' <summary>
    ''' Closes the main window the way another program asks it to, and waits until it is gone.
    ''' </summary>
    Public Sub StopProgram(form As MainForm)
        PlcMemory.SaveBase(PlcMemory.ProgramNum) = True
        WaitFor(Function() Application.OpenForms.OfType(Of MainForm).Count = 0)
    End Sub
End Module
