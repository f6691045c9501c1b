' Stand-in for the SQL Server that holds PLCAP's tables, which can't be had here. It speaks the TDS
' that SqlClient sends (prelogin, login, SQL batches, RPC calls to sp_executesql) and hands each
' statement to SQLite through Mono.Data.Sqlite. Rows go back with their column types, changes with
' their counts, and a failing statement as a SQL Server error. Any login is taken; no encryption.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class SqlServer
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Db As SqliteConnection
    Private ReadOnly Clients As New List(Of TcpClient)

    ''' <summary>
    ''' SqlServer.exe [port] [database file] [scripts to run first]: serves until it is ended.
    ''' </summary>
    Public Shared Sub Main(args As String())
        Dim server As New SqlServer(If(args.Length > 0, CInt(args(0)), 14330), If(args.Length > 1, args(1), "PLCAP.db"))
        For Each script In args.Skip(2)
            Using cmd As New SqliteCommand(Translate(File.ReadAllText(script)), server.Db)
                cmd.ExecuteNonQuery()
            End Using
        Next
        server.Start()
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' A server on 127.0.0.1:Port over the SQLite database in DataFile (":memory:" for none).
    ''' </summary>
    Public Sub New(Port As Integer, DataFile As String)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Db = New SqliteConnection("Data Source=" & DataFile)
        Db.Open()
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim accept As New Thread(
            Sub()
                Try
                    Do
                        Dim client = Listener.AcceptTcpClient()
                        SyncLock Clients
                            Clients.Add(client)
                        End SyncLock
                        Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                        worker.Start()
                    Loop
                Catch ex As Exception
                    ' The listener stopped.
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    ''' <summary>
    ''' Stops listening, drops every connection and closes the database.
    ''' </summary>
    Public Sub [Stop]()
        Listener.Stop()
        SyncLock Clients
            For Each client In Clients
                client.Close()
            Next
        End SyncLock
        SyncLock Db
            Db.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Answers one client's messages until it leaves.
    ''' </summary>
    Private Sub Serve(Client As TcpClient)
        Dim s = Client.GetStream()
        Try
            Do
                Dim type As Byte
                Dim r As New BinaryReader(New MemoryStream(ReadMessage(s, type)), Encoding.Unicode)
                Select Case type
                    Case 18 ' prelogin: version 11.0, encryption not supported
                        Send(s, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 11, 0, 0, 0, 0, 0, 2})
                    Case 16 ' login
                        Send(s, LoginAck())
                    Case 1 ' SQL batch, after its headers
                        r.ReadBytes(r.ReadInt32() - 4)
                        Send(s, Execute(New String(r.ReadChars(CInt(r.BaseStream.Length - r.BaseStream.Position) \ 2)), New Dictionary(Of String, Object), &HFD, 0))
                    Case 3 ' RPC
                        r.ReadBytes(r.ReadInt32() - 4)
                        Send(s, Rpc(r))
                End Select
            Loop
        Catch ex As Exception
            ' The client left or the server stopped.
        Finally
            Client.Close()
            SyncLock Clients
                Clients.Remove(Client)
            End SyncLock
        End Try
    End Sub

    Private Shared Function ReadMessage(s As Stream, ByRef Type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim head(7) As Byte
        Do
            ReadFull(s, head)
            Type = head(0)
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            ReadFull(s, body)
            message.Write(body, 0, body.Length)
        Loop Until (head(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Sub ReadFull(s As Stream, Buffer As Byte())
        Dim n = 0
        While n < Buffer.Length
            Dim k = s.Read(Buffer, n, Buffer.Length - n)
            If k = 0 Then Throw New EndOfStreamException()
            n += k
        End While
    End Sub

    ''' <summary>
    ''' Sends a reply in packets of at most 4096 bytes.
    ''' </summary>
    Private Shared Sub Send(s As Stream, Data As Byte())
        Dim id = 1
        For i = 0 To Data.Length - 1 Step 4088
            Dim n = Math.Min(4088, Data.Length - i)
            s.Write(New Byte() {4, If(i + n = Data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            s.Write(Data, i, n)
            id += 1
        Next
    End Sub

    Private Shared Sub BVarChar(w As BinaryWriter, Text As String)
        w.Write(CByte(Text.Length))
        w.Write(Text.ToCharArray())
    End Sub

    Private Shared Function LoginAck() As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
        Dim name = "SQLite"
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' the collation that strings are sent in
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + 2 * name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4}) ' T-SQL, TDS 7.4
        BVarChar(w, name)
        w.Write(New Byte() {11, 0, 0, 0})
        Done(w, &HFD, 0, 0)
        Return m.ToArray()
    End Function

    Private Shared Sub Done(w As BinaryWriter, Token As Byte, Status As Integer, Count As Long)
        w.Write(Token)
        w.Write(CUShort(Status))
        w.Write(CUShort(0))
        w.Write(Count)
    End Sub

    ''' <summary>
    ''' An RPC call: sp_executesql with the statement, the parameters' declarations, then their values.
    ''' </summary>
    Private Function Rpc(r As BinaryReader) As Byte()
        Dim nameLength = r.ReadUInt16()
        Dim name = If(nameLength = &HFFFF, CStr(r.ReadUInt16()), New String(r.ReadChars(nameLength)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim parameter = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(parameter, ReadValue(r)))
        End While
        Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
        If name = "10" OrElse name.ToLower() = "sp_executesql" Then
            w.Write(Execute(CStr(values(0).Value), values.Skip(2).ToDictionary(Function(v) v.Key, Function(v) v.Value), &HFF, 1))
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0)
        Else
            Fault(w, "Could not find stored procedure '" & name & "'.")
            Done(w, &HFE, 2, 0)
        End If
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' One parameter value: int, float, datetime, bit or nvarchar.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type = &HE7 Then
            r.ReadBytes(7)
            Dim length = r.ReadUInt16()
            If length = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(length))
        End If
        r.ReadByte()
        Dim b = r.ReadBytes(r.ReadByte())
        If b.Length = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 : Return If(b.Length = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))
            Case &H6D : Return If(b.Length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0))
            Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(b, 4) / 0.3))
            Case &H68 : Return b(0) <> 0
        End Select
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ''' <summary>
    ''' Runs a batch on SQLite: each result set as column types and rows, then the count of changed
    ''' rows; a failing batch as an error.
    ''' </summary>
    Private Function Execute(Sql As String, Values As Dictionary(Of String, Object), Token As Byte, More As Integer) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
        SyncLock Db
            Try
                Using cmd As New SqliteCommand(Translate(Sql), Db)
                    For Each v In Values
                        cmd.Parameters.AddWithValue(v.Key, v.Value)
                    Next
                    Using reader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then Done(w, Token, &H11, Rows(w, reader))
                        Loop While reader.NextResult()
                        reader.Close()
                        Done(w, Token, More Or If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0))
                    End Using
                End Using
            Catch ex As Exception
                m.SetLength(0)
                Fault(w, ex.Message)
                Done(w, Token, More Or 2, 0)
            End Try
        End SyncLock
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' T-SQL that SQLite reads otherwise: an identity column becomes SQLite's self-numbering key.
    ''' </summary>
    Private Shared Function Translate(Sql As String) As String
        Return Regex.Replace(Sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' An error of class 16, which makes SqlClient throw.
    ''' </summary>
    Private Shared Sub Fault(w As BinaryWriter, Message As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(14 + 2 * Message.Length))
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(Message.Length))
        w.Write(Message.ToCharArray())
        w.Write(New Byte() {0, 0})
        w.Write(1)
    End Sub

    ''' <summary>
    ''' The column types and rows of one result set; returns the row count.
    ''' </summary>
    Private Shared Function Rows(w As BinaryWriter, Reader As SqliteDataReader) As Long
        Dim types(Reader.FieldCount - 1) As TypeCode
        w.Write(CByte(&H81))
        w.Write(CUShort(Reader.FieldCount))
        For i = 0 To Reader.FieldCount - 1
            Select Case Type.GetTypeCode(Reader.GetFieldType(i))
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : types(i) = TypeCode.Int32
                Case TypeCode.Single, TypeCode.Decimal : types(i) = TypeCode.Double
                Case TypeCode.Int64, TypeCode.Double, TypeCode.DateTime, TypeCode.Boolean : types(i) = Type.GetTypeCode(Reader.GetFieldType(i))
                Case Else : types(i) = TypeCode.String
            End Select
            w.Write(0)
            w.Write(CUShort(1))
            Select Case types(i)
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' nvarchar(4000)
            End Select
            BVarChar(w, Reader.GetName(i))
        Next
        Dim count = 0L
        While Reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To Reader.FieldCount - 1
                Dim v = Reader.GetValue(i)
                Dim b As Byte() = Nothing
                If Not IsDBNull(v) Then
                    Select Case types(i)
                        Case TypeCode.Int32 : b = BitConverter.GetBytes(CInt(v))
                        Case TypeCode.Int64 : b = BitConverter.GetBytes(CLng(v))
                        Case TypeCode.Double : b = BitConverter.GetBytes(CDbl(v))
                        Case TypeCode.DateTime
                            Dim d = CDate(v)
                            b = BitConverter.GetBytes((d.Date - New Date(1900, 1, 1)).Days).Concat(BitConverter.GetBytes(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))).ToArray()
                        Case TypeCode.Boolean : b = New Byte() {If(CBool(v), 1, 0)}
                        Case Else : b = Encoding.Unicode.GetBytes(CStr(v))
                    End Select
                End If
                If types(i) = TypeCode.String Then
                    w.Write(CUShort(If(b Is Nothing, &HFFFF, b.Length)))
                Else
                    w.Write(CByte(If(b Is Nothing, 0, b.Length)))
                End If
                If b IsNot Nothing Then w.Write(b)
            Next
            count += 1
        End While
        Return count
    End Function
End Class
