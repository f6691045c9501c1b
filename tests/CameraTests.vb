Imports System.Threading.Tasks

''' <summary>
''' The camera jobs, each with two cameras in PlcMemory.Cam and the vision stand-in serving their
''' blocks of the test's shared memory. Its scene: program 1 finds (5, 7) and (-2, 3), program 2
''' finds (10, 20).
''' </summary>
Public Class CameraTests
    Implements IDisposable
    Private ReadOnly Vision As Process
    Private ReadOnly Cam0, Cam1 As Camera

    ''' <summary>
    ''' Cam is cleared before the two cameras are added, so Cam0 and Cam1 sit at indices 0 and 1
    ''' whatever an earlier test left there.
    ''' </summary>
    Public Sub New()
        PlcMemory.Init()
        PlcMemory.Cam.Clear()
        Cam0 = New Camera
        PlcMemory.Cam.Add(Cam0)
        Cam1 = New Camera
        PlcMemory.Cam.Add(Cam1)
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisionProgram.exe")
        ' Each argument after the settings file and the 2 has the form program:X,Y,Score; the
        ' first test reads 5, 7 and 0.9 back as X, Y and Score.
        Vision = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" ""{App.配置文件}"" 2 1:5,7,0.9 1:-2,3,0.5 2:10,20,0.8") With {.UseShellExecute = False})
        ' Tests start only once both cameras report not Busy; WaitFor throws TimeoutException
        ' after 10 s.
        Program.WaitFor(Function() Not Cam0.Busy AndAlso Not Cam1.Busy)
    End Sub

    ''' <summary>
    ''' WaitForExit after Kill makes sure the process has ended before the next test starts its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Vision.Kill()
        Vision.WaitForExit()
    End Sub

    <Fact>
    Public Sub TriggerIsBusyThenItsResultDecodesOnce()
        Assert.True(Cam0.SetTrigger(1))
        ' Busy is already True when SetTrigger returns, before any result has arrived.
        Assert.True(Cam0.Busy)
        Program.WaitFor(Function() Not Cam0.Busy)
        Dim result = Cam0.CCD_Result
        Assert.Equal({5.0, -2.0}, result.Select(Function(p) p.X))
        Assert.Equal({7.0, 3.0}, result.Select(Function(p) p.Y))
        Assert.Equal({0.9, 0.5}, result.Select(Function(p) p.Score))
        ' The second read returns the same list object, so the result is decoded only once.
        Assert.Same(result, Cam0.CCD_Result)
    End Sub

    <Fact>
    Public Sub TriggerIsRefusedWhileBusyAndClrDropsIt()
        Assert.True(Cam0.SetTrigger(1))
        ' A second trigger is refused while the first is still pending.
        Assert.False(Cam0.SetTrigger(2))
        Cam0.Clr()
        Program.WaitFor(Function() Not Cam0.Busy)
        Assert.Empty(Cam0.CCD_Result)
    End Sub

    <Fact>
    Public Sub ManualCommandMovesTheOriginAndTakesAnImage()
        Cam0.ImageUpdate = False
        ' After the command, OrgX is 30 and OrgY is -40, so the Y origin comes back negated.
        Cam0.Man(True, 30, 40, False, True) = True
        Program.WaitFor(Function() Not Cam0.Man)
        Assert.Equal(30, Cam0.OrgX)
        Assert.Equal(-40, Cam0.OrgY)
        Assert.True(Cam0.ImageUpdate)
        Assert.True(Cam0.SetTrigger(2))
        Program.WaitFor(Function() Not Cam0.Busy)
        ' Program 2 finds (10, 20), and the result is shifted by the new origin: X = 10 - 30 = -20
        ' and Y = 20 - (-40) = 60.
        Assert.Equal(-20.0, Cam0.CCD_Result.Single().X)
        Assert.Equal(60.0, Cam0.CCD_Result.Single().Y)
    End Sub

    <Fact>
    Public Sub GetImageReturnsOnceTheImageIsTaken()
        Cam0.ImageUpdate = False
        ' GetImage runs on a worker thread so that a call that never returns fails the 10 s Wait
        ' instead of hanging the test.
        Dim request = Task.Run(Function() Cam0.GetImage())
        Assert.True(request.Wait(10000))
        Assert.True(Cam0.ImageUpdate)
    End Sub

    <Fact>
    Public Sub TwoCamerasUseSeparateBlocksThatStartNumMoves()
        Cam0.DistanceErr = 0.5
        Cam1.DistanceErr = 1.5
        Assert.True(Cam0.SetTrigger(1))
        Assert.True(Cam1.SetTrigger(2))
        Program.WaitFor(Function() Not Cam0.Busy AndAlso Not Cam1.Busy)
        Assert.Equal(2, Cam0.CCD_Result.Count)
        Assert.Equal(10.0, Cam1.CCD_Result.Single().X)
        Assert.Equal(0.5, Cam0.DistanceErr)
        ' With StartNum at 1, Cam0.DistanceErr returns Cam1's 1.5. StartNum is shared, so Finally
        ' puts it back to 0 for the other tests.
        Camera.StartNum = 1
        Try
            Assert.Equal(1.5, Cam0.DistanceErr)
        Finally
            Camera.StartNum = 0
        End Try
    End Sub
End Class
