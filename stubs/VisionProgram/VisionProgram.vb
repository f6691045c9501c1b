' Stand-in for the vision program on the other side of the cameras' shared memory (Camera.vb). The
' real one looks at camera images; this one maps the same file and plays the vision side of each
' camera block from a scene given on its command line:
'   mono VisionProgram.exe <PLCAP.ini> <cameras> [program:x,y,score ...]
' It serves the blocks of cameras 0 to cameras - 1 until it is stopped. Vision program N finds the
' scene points listed for N, each given relative to the block's origin, which a manual command sets.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports PLCAP
Imports Addr = PLCAP.Camera.AddrEnum
Imports Bit = PLCAP.Camera.AddrBitEnum

Module VisionProgram
    ''' <summary>
    ''' How long one look takes, in ms; Busy holds meanwhile.
    ''' </summary>
    Private Const LookMs As Integer = 100
    ''' <summary>
    ''' The scene: {program, x, y, score} a point.
    ''' </summary>
    Private ReadOnly Scene As New List(Of Double())
    Private Mem As SaveBaseMemory

    ''' <summary>
    ''' Maps the shared memory that the settings file names, as PLCAP does, starts each block with
    ''' its origin at 0 and not busy, then serves the blocks.
    ''' </summary>
    Sub Main(args As String())
        App.配置文件 = Path.GetFullPath(args(0))
        PlcMemory.Init()
        Mem = PlcMemory.SaveBase
        For Each p In args.Skip(2)
            Scene.Add(p.Split(":"c, ","c).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray())
        Next
        Dim blocks = Enumerable.Range(0, CInt(args(1))).Select(Function(n) SaveBaseMemory.Camera_No + n * 10000).ToArray()
        For Each b In blocks
            Mem.Write(b + Addr.OrgX, 0)
            Mem.Write(b + Addr.OrgY, 0)
            Mem.Write(b + Addr.Bit, CByte(Bit.Busy), False)
        Next
        Do
            For Each b In blocks
                Serve(b)
            Next
            Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Answers what the PLC side asked of one block: Clr, a manual command, an image, a trigger.
    ''' </summary>
    Private Sub Serve(Block As Integer)
        If Mem.ReadBoolean(Block + Addr.Bit, Bit.Clr) Then Clear(Block)
        If Mem.ReadBoolean(Block + Addr.Bit, Bit.Man) Then
            ' The origin moves to the axis values, each negated when its bit is set.
            Mem.Write(Block + Addr.OrgX, If(Mem.ReadBoolean(Block + Addr.Bit, Bit.AxisX_Negate), -1, 1) * Mem.ReadInt16(Block + Addr.AxisX))
            Mem.Write(Block + Addr.OrgY, If(Mem.ReadBoolean(Block + Addr.Bit, Bit.AxisY_Negate), -1, 1) * Mem.ReadInt16(Block + Addr.AxisY))
            If Mem.ReadBoolean(Block + Addr.Bit, Bit.GetImageMan) Then Mem.Write(Block + Addr.Bit, CByte(Bit.ImageUpdate), True)
            Mem.Write(Block + Addr.Bit, CByte(Bit.Man), False)
        End If
        If Mem.ReadBoolean(Block + Addr.Bit, Bit.GetImage) Then
            Mem.Write(Block + Addr.Bit, CByte(Bit.ImageUpdate), True)
            Mem.Write(Block + Addr.Bit, CByte(Bit.GetImage), False)
        End If
        Dim num = Mem.ReadInt16(Block + Addr.TriggerNum)
        If num >= 0 Then Look(Block, num)
    End Sub

    ''' <summary>
    ''' Runs vision program Num under Busy, then hands its points over: the length and the list, then
    ''' ResultRead, then a negative trigger number. Clr meanwhile drops the look.
    ''' </summary>
    Private Sub Look(Block As Integer, Num As Short)
        Mem.Write(Block + Addr.Bit, CByte(Bit.Busy), True)
        Dim clock = Stopwatch.StartNew()
        Do While clock.ElapsedMilliseconds < LookMs
            If Mem.ReadBoolean(Block + Addr.Bit, Bit.Clr) Then Clear(Block) : Return
            Thread.Sleep(1)
        Loop
        Dim found = Scene.Where(Function(p) p(0) = Num).Select(Function(p) New XY_Score With {
            .X = p(1) - Mem.ReadInt32(Block + Addr.OrgX), .Y = p(2) - Mem.ReadInt32(Block + Addr.OrgY), .Score = p(3)}).ToList()
        Using ms As New MemoryStream
            Call New BinaryFormatter().Serialize(ms, found)
            Mem.Write(Block + Addr.CCD_Result, CShort(ms.Length))
            Mem.Write(Block + Addr.CCD_Result + 2, ms.ToArray())
        End Using
        Mem.Write(Block + Addr.Bit, CByte(Bit.ResultRead), True)
        Mem.Write(Block + Addr.TriggerNum, CShort(-1))
        Mem.Write(Block + Addr.Bit, CByte(Bit.Busy), False)
    End Sub

    ''' <summary>
    ''' Drops the pending trigger and the results, then clears Clr.
    ''' </summary>
    Private Sub Clear(Block As Integer)
        Mem.Write(Block + Addr.CCD_Result, CShort(0))
        Mem.Write(Block + Addr.Bit, CByte(Bit.ResultRead), False)
        Mem.Write(Block + Addr.TriggerNum, CShort(-1))
        Mem.Write(Block + Addr.Bit, CByte(Bit.Busy), False)
        Mem.Write(Block + Addr.Bit, CByte(Bit.Clr), False)
    End Sub
End Module
