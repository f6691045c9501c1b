Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The program's start and the shared helpers and types of its parts.
''' </summary>
Public Module Module1

    ''' <summary>
    ''' Runs the trial checks, sets up the PLC memory and the scan, opens the motion engine and shows
    ''' the main window.
    ''' </summary>
    Public Sub Main()
        Global.Licensing.TrialGuard.Check()
        Global.Expiration.ExpiryGuard.EnsureNotExpired()
        Global.TrialExpiry.ExpiryGuard.CheckExpiry()
        Application.EnableVisualStyles()
        PlcMemory.Init()
        Wmx_Card.Open()
        PlcMemory.Start()
        Application.Run(New MainForm)
    End Sub

    ''' <summary>
    ''' The value with the given number of decimals.
    ''' </summary>
    Public Function Format(Value As Double, Digits As Integer) As String
        Return Value.ToString("F" & Digits, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An object from the bytes that BinaryFormatter wrote.
    ''' </summary>
    Public Function Deserialize(Of T)(Bytes As Byte()) As T
        Using ms As New IO.MemoryStream(Bytes)
            Return CType(New BinaryFormatter().Deserialize(ms), T)
        End Using
    End Function

    ''' <summary>
    ''' A key of an INI file, or Default when the file, the section or the key is missing.
    ''' </summary>
    Public Function GetINI(Section As String, Key As String, [Default] As String, File As String) As String
        If Not IO.File.Exists(File) Then Return [Default]
        Dim current As String = Nothing
        For Each raw In IO.File.ReadAllLines(File)
            Dim line = raw.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = line.Substring(1, line.Length - 2).Trim()
            ElseIf String.Equals(current, Section, StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                Dim eq = line.IndexOf("="c)
                If String.Equals(line.Substring(0, eq).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(eq + 1).Trim()
                End If
            End If
        Next
        Return [Default]
    End Function

    ''' <summary>
    ''' The PLC's bit areas, stored by name.
    ''' </summary>
    Public Enum Bit_Type
        X
        Y
        R
        T
        C
    End Enum

    ''' <summary>
    ''' 电机方向
    ''' </summary>
    Public Enum Orientation
        正向
        反向
    End Enum

    ''' <summary>
    ''' A 16-bit value and its two bytes, By(0) the low one.
    ''' </summary>
    Public Structure Bit16_Base
        Public U As UShort
        Public Property By(Index As Integer) As Byte
            Get
                Return CByte((U >> (8 * Index)) And &HFF)
            End Get
            Set(value As Byte)
                U = CUShort((U And Not (&HFF << (8 * Index))) Or (CInt(value) << (8 * Index)))
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' A 32-bit value and its four bytes, By(0) the lowest.
    ''' </summary>
    Public Structure Bit32_Base
        Public L As Integer
        Public Property By(Index As Integer) As Byte
            Get
                Return CByte((L >> (8 * Index)) And &HFF)
            End Get
            Set(value As Byte)
                L = (L And Not (&HFF << (8 * Index))) Or (CInt(value) << (8 * Index))
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' A PLC address: word + bit / 100 for relays, the number for timers, counters and words.
    ''' </summary>
    Public Structure CHData
        Public Addr As Double
    End Structure

    ''' <summary>
    ''' A list that keeps only its newest Capacity entries.
    ''' </summary>
    Public Class RunnelList(Of T)
        Inherits List(Of T)
        Private ReadOnly Capacity_ As Integer
        Public Sub New(Capacity As Integer)
            Capacity_ = Capacity
        End Sub
        Public Shadows Sub Add(Item As T)
            SyncLock Me
                MyBase.Add(Item)
                If Count > Capacity_ Then RemoveRange(0, Count - Capacity_)
            End SyncLock
        End Sub
    End Class

End Module

''' <summary>
''' One point that the vision program found, with its score.
''' </summary>
<Serializable()>
Public Class XY_Score
    Public X As Double
    Public Y As Double
    Public Score As Double
End Class
