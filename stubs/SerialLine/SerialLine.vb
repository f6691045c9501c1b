' Stand-in for the serial cable between a driver and its device: a pty pair whose program end is
' linked under the driver's port name in the working folder, where Mono's SerialPort opens it
' (ptyshim.c, preloaded, lets Mono set its modem lines and parity there). The device end hands on
' what the program sends and sends the device's answers. Mono never raises DataReceived: for drivers
' whose replies arrive through that event, a pump raises it through Mono's own raiser while bytes
' wait. Mono has no ReceivedBytesThreshold (it throws NotImplementedException): TakeThreshold patches
' its setter, with the served Harmony, to take the value and do nothing, as the pump raises the event
' for any count.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading

Public Class SerialLine
    Implements IDisposable

    Private Declare Function posix_openpt Lib "libc" (Flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (Fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (Fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (Fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (Path As String, Flags As Integer) As Integer
    Private Declare Function read Lib "libc" (Fd As Integer, Buffer As Byte(), Count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (Fd As Integer, Buffer As Byte(), Count As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (Fd As Integer) As Integer
    Private Declare Function symlink Lib "libc" (Target As String, Link As String) As Integer

    ''' <summary>
    ''' The bytes the program sent, as they reach the device end.
    ''' </summary>
    Public Event Received(Bytes As Byte())
    ''' <summary>
    ''' Each text the program sent, up to TextEnd and without it.
    ''' </summary>
    Public Event ReceivedText(Text As String)
    ''' <summary>
    ''' What ends a text that ReceivedText hands on.
    ''' </summary>
    Public TextEnd As String = vbLf
    Private Input As String = ""

    Private ReadOnly Master, Slave As Integer
    Private ReadOnly Link As String
    Private ReadOnly Workers As New List(Of Thread)
    Private Run As Boolean = True

    ''' <summary>
    ''' Lays the line for Port under its port name. With Pump, Port's DataReceived is raised while
    ''' bytes wait for it.
    ''' </summary>
    Public Sub New(Port As SerialPort, Optional Pump As Boolean = False)
        Const O_RDWR = 2, O_NOCTTY = &H100, O_NONBLOCK = &H800
        Master = posix_openpt(O_RDWR Or O_NOCTTY Or O_NONBLOCK)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then Throw New IO.IOException("no pty")
        Dim name = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(Master))
        ' Held open, so that the line stays up while the driver's port is closed.
        Slave = open(name, O_RDWR Or O_NOCTTY)
        Link = IO.Path.Combine(IO.Directory.GetCurrentDirectory(), Port.PortName)
        IO.File.Delete(Link)
        If symlink(name, Link) <> 0 Then Throw New IO.IOException("can't link " & Link)
        Start(AddressOf Listen)
        If Pump Then Start(Sub() Raise(Port))
    End Sub

    ''' <summary>
    ''' Lets a driver that sets ReceivedBytesThreshold (FP_Server) be made under Mono; call it first.
    ''' </summary>
    Public Shared Sub TakeThreshold()
        Dim setter = GetType(SerialPort).GetProperty("ReceivedBytesThreshold").GetSetMethod()
        Dim harmony As New HarmonyLib.Harmony("SerialLine")
        If HarmonyLib.Harmony.GetPatchInfo(setter) Is Nothing Then
            harmony.Patch(setter, New HarmonyLib.HarmonyMethod(GetType(SerialLine).GetMethod("Take", BindingFlags.Static Or BindingFlags.NonPublic)))
        End If
    End Sub

    Private Shared Function Take() As Boolean
        Return False
    End Function

    Private Sub Start(Work As ThreadStart)
        Dim worker As New Thread(Work) With {.IsBackground = True}
        Workers.Add(worker)
        worker.Start()
    End Sub

    Private Sub Listen()
        Dim buffer(4095) As Byte
        Do While Run
            Dim n = CInt(read(Master, buffer, New IntPtr(buffer.Length)))
            If n > 0 Then
                RaiseEvent Received(buffer.Take(n).ToArray())
                If ReceivedTextEvent IsNot Nothing Then Split(Text.Encoding.ASCII.GetString(buffer, 0, n))
            Else
                Thread.Sleep(1)
            End If
        Loop
    End Sub

    Private Sub Split(Text As String)
        Input &= Text
        Dim at = Input.IndexOf(TextEnd)
        Do While at >= 0
            Dim piece = Input.Substring(0, at)
            Input = Input.Substring(at + TextEnd.Length)
            RaiseEvent ReceivedText(piece)
            at = Input.IndexOf(TextEnd)
        Loop
    End Sub

    ''' <summary>
    ''' Raises Port's DataReceived through Mono's internal OnDataReceived while its port is open and
    ''' bytes wait.
    ''' </summary>
    Private Sub Raise(Port As SerialPort)
        Const Hidden = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim raiser = GetType(SerialPort).GetMethod("OnDataReceived", Hidden, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim args = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), Hidden, Nothing, {SerialData.Chars}, Nothing)
        Do While Run
            Try
                If Port.IsOpen AndAlso Port.BytesToRead > 0 Then raiser.Invoke(Port, {args})
            Catch ex As Exception
            End Try
            Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Sends the device's bytes to the program.
    ''' </summary>
    Public Sub Send(Bytes As Byte())
        write(Master, Bytes, New IntPtr(Bytes.Length))
    End Sub

    Public Sub Send(Text As String)
        Send(System.Text.Encoding.ASCII.GetBytes(Text))
    End Sub

    ''' <summary>
    ''' Stops the line and removes its link.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Run = False
        Workers.ForEach(Sub(w) w.Join())
        IO.File.Delete(Link)
        close(Slave)
        close(Master)
    End Sub
End Class
