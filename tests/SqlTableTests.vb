Imports System.Data.SqlClient

''' <summary>
''' Starts the SQL Server stand-in where the settings' connection string points, with the tables of
''' PLCAP.sql, for each test, and stops it after.
''' </summary>
Public MustInherit Class SqlServerTest
    Implements IDisposable
    Protected ReadOnly Server As SqlServer

    Public Sub New()
        ' The port is the part of the connection string's DataSource after the comma, so
        ' "host,1433" starts the server on 1433; a DataSource without a comma throws here.
        Server = New SqlServer(CInt(New SqlConnectionStringBuilder(PlcConfig.ConnectionString).DataSource.Split(","c)(1)), ":memory:")
        Server.Start()
        ' The schema script goes through Query after Start, so each test begins with the tables
        ' already created and nothing left from another test.
        Query(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PLCAP.sql")))
    End Sub

    ''' <summary>
    ''' The rows that Sql gives, read straight from the server.
    ''' </summary>
    Protected Function Query(Sql As String) As IEnumerable(Of Object())
        ' Fill runs the whole batch, so several statements separated by semicolons can go in one
        ' call.
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(Sql, PlcConfig.ConnectionString)
            adapter.Fill(table)
        End Using
        ' The rows are copied into the DataTable before the adapter is disposed, so enumerating
        ' the result twice does not run the SQL again.
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes each test's instance, so every server is stopped even when a test fails.
        Server.Stop()
    End Sub
End Class

Public Class IoTableTests
    Inherits SqlServerTest

    <Fact>
    Public Sub FillByLoadsOnlyTheRowsOfOneType()
        Dim table As New IoTable("IO_DB")
        Assert.True(table.Add(1.01, Bit_Type.X, "启动", "Start", "", ""))
        Assert.True(table.Add(1.02, Bit_Type.Y, "报警", "Alarm", "", ""))
        Assert.True(table.Add(2, Bit_Type.X, "停止", "Stop", "", ""))
        ' The Y row between the two X rows must be skipped, and the X rows come back in the order
        ' they were added.
        Assert.True(table.FillBy(Bit_Type.X))
        Assert.Equal({"X 启动 Start", "X 停止 Stop"}, table.Rows.Cast(Of DataRow).Select(Function(r) $"{r(DB_Const.Type)} {r(DB_Const.R_CN)} {r(DB_Const.R_EN)}"))
    End Sub

    <Fact>
    Public Sub EachUpdateChangesOnlyItsColumnInTheRowOfThatTypeAndAddress()
        Dim table As New IoTable("IO_DB")
        ' These rows share either the address or the type with the target, so an update keyed on
        ' only one of them would change a second row.
        table.Add(2.1, Bit_Type.X, "", "", "", "")
        table.Add(2.1, Bit_Type.Y, "", "", "", "")
        table.Add(2.11, Bit_Type.X, "", "", "", "")
        ' The address goes as Module1.Format gives it, "2.10", and matches the stored 2.1.
        Assert.True(table.Update_R_CN(2.1, Bit_Type.X, "输入"))
        Assert.True(table.Update_R_EN(2.1, Bit_Type.X, "Input"))
        Assert.True(table.Update_E_CN(2.1, Bit_Type.X, "错误"))
        Assert.True(table.Update_E_EN(2.1, Bit_Type.X, "Error"))
        ' Untouched rows hold empty strings, so joining five columns gives the type followed by
        ' four spaces.
        Assert.Equal({"X 输入 Input 错误 Error", "Y    ", "X    "}, Query("SELECT Type, R_CN, R_EN, E_CN, E_EN FROM IO_DB ORDER BY ID").Select(Function(r) String.Join(" ", r)))
    End Sub

    <Fact>
    Public Sub FillByKeepsTheLoadedRowsWhenTheServerIsStopped()
        Dim table As New IoTable("IO_DB")
        table.Add(3, Bit_Type.R, "", "", "", "")
        Assert.True(table.FillBy(Bit_Type.R))
        ' Stopping the server makes the next FillBy fail, and the following asserts show that the
        ' failure leaves the row already loaded in place.
        Server.Stop()
        Assert.False(table.FillBy(Bit_Type.R))
        Assert.Equal(1, table.Rows.Count)
    End Sub
End Class

Public Class YieldLogTests
    Inherits SqlServerTest

    <Fact>
    Public Sub UpdateChangesOnlyTheRowAtThatTime()
        Dim log As New YieldLog_db
        Dim day As New Date(2024, 5, 6)
        Assert.True(log.Add(day, "100"))
        ' 13.75 hours after midnight is 13:45.
        Assert.True(log.Add(day.AddHours(13.75), "200"))
        Assert.True(log.Add(day.AddDays(1), "300"))
        Assert.True(log.Update(day.AddHours(13.75), "150"))
        ' No row was added at 08:00, so Update returns False and changes nothing.
        Assert.False(log.Update(day.AddHours(8), "400"))
        ' The rows come back in insertion order, and Update keeps each row's time.
        Dim rows = Query("SELECT 時間, 資料 FROM YieldLog ORDER BY 編號")
        Assert.Equal({day, day.AddHours(13.75), day.AddDays(1)}, rows.Select(Function(r) CDate(r(0))))
        Assert.Equal({"100", "150", "300"}, rows.Select(Function(r) CStr(r(1))))
    End Sub

    <Fact>
    Public Sub FillByLoadsTheWholeDay()
        Dim log As New YieldLog_db
        Dim day As New Date(2024, 5, 6)
        ' The rows one minute before the day and on the next day fall outside it, so only the two
        ' rows within the day remain.
        log.Add(day.AddMinutes(-1), "90")
        log.Add(day, "100")
        log.Add(day.AddHours(13.75), "200")
        log.Add(day.AddDays(1), "300")
        ' 08:00 has no row of its own, so FillBy has to load the whole day of the time it is
        ' given.
        Assert.True(log.FillBy(day.AddHours(8)))
        Assert.Equal({"100", "200"}, log.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("資料"))))
    End Sub
End Class

Public Class ProductTableTests
    Inherits SqlServerTest

    <Fact>
    Public Sub FillLoadsTheTableAndDelAllEmptiesIt()
        ' The rows are inserted straight into the server, so Fill is tested only on reading them.
        Query("INSERT INTO tb_product (id, name, img) VALUES (1, 'A', 'a.png'); INSERT INTO tb_product (id, name, img) VALUES (2, 'B', 'b.png')")
        Dim table As New Product_db
        Assert.True(table.Fill())
        Assert.Equal({"A a.png", "B b.png"}, table.Rows.Cast(Of DataRow).Select(Function(r) $"{r("name")} {r("img")}"))
        Assert.True(table.DelAll())
        ' The check reads the server directly, so it proves that DelAll removed the stored rows
        ' and not just the loaded ones.
        Assert.Empty(Query("SELECT id FROM tb_product"))
    End Sub
End Class
