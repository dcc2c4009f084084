' sql.vb and getcon.GetConn2 against the SQL Server stand-in (stubs/TdsServer) on a free loopback port.
Public Class SqlTests
    Inherits WithSettings
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server and a freshly
    ''' made database.
    ''' </summary>
    Private ReadOnly oServer As New TdsServer(WorkDir)
    Private ReadOnly oConn As System.Data.SqlClient.SqlConnection

    Public Sub New()
        ' sqlserver.s3db is remade from app.sql before the server starts, so each test begins from
        ' the same data. GetConn2OpensTheServerTheSysvarValuesName expects the file's base name as
        ' the connection's Database.
        TestSetup.NewDatabase(WorkDir & "sqlserver.s3db", "app.sql")
        ' Port 0 lets the server take a free port. That is why Port is read only after Start.
        oServer.Start(0)
        ' The "host,port" form is how SqlClient takes a port in a data source, and it is set
        ' before GetConn2 is called.
        Reg.SetRegistryKey("Server1", "127.0.0.1," & oServer.Port)
        oConn = getcon.GetConn2("1")
        sql.SQLExecute(oConn, "CREATE TABLE cust (Code NVARCHAR(10), Name NVARCHAR(40), Qty INT, Price FLOAT, Active BIT, Datetime0 DATETIME)")
        ' Row A fills every column and row B leaves Datetime0 NULL. The tests rely on Qty 2 and 5,
        ' Price 1.5 and 2.25, and Active 1 and 0.
        sql.SQLExecute(oConn, "INSERT INTO cust VALUES (N'A', N'Anh', 2, 1.5, 1, '20240131 10:11:12'), (N'B', N'Binh', 5, 2.25, 0, NULL)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is closed before the server it talks to is stopped.
        oConn.Close()
        oServer.Stop()
    End Sub

    Private Function Retrieve(ByVal cSQL As String) As DataTable
        Dim ds As New DataSet
        ' Each call fills a new DataSet under the name "t", so results from separate calls never
        ' share a table.
        sql.SQLRetrieve(oConn, cSQL, "t", ds)
        Return ds.Tables("t")
    End Function

    ' A row of a table that lacks the key (the first column) and has one the table lacks.
    Private Function PartRow(ByVal cName As String) As DataRow
        Dim t As New DataTable
        t.Columns.Add("Name")
        ' Datetime0 is typed Date, so its DBNull goes through the null-date path rather than the
        ' string one.
        t.Columns.Add("Datetime0", GetType(Date))
        t.Columns.Add("Other")
        Return t.Rows.Add(cName, DBNull.Value, "x")
    End Function

    <Fact>
    Public Sub GetConn2OpensTheServerTheSysvarValuesName()
        Assert.Equal(ConnectionState.Open, oConn.State)
        Assert.Equal("sqlserver", oConn.Database)
    End Sub

    <Fact>
    Public Sub SQLRetrieveFillsTypedRows()
        Dim t As DataTable = Retrieve("SELECT * FROM cust ORDER BY Code")
        ' Items follow the CREATE TABLE order: INT comes back as 2, FLOAT as the Double 1.5 and
        ' BIT as True.
        Assert.Equal(New Object() {"A", "Anh", 2, 1.5, True, #1/31/2024 10:11:12 AM#}, t.Rows(0).ItemArray)
        Assert.True(IsDBNull(t.Rows(1)("Datetime0")))
    End Sub

    <Fact>
    Public Sub SQLInsertWritesTheRowsColumnsWithQuoteAndNullDate()
        Assert.Equal(1, sql.SQLInsert(oConn, "cust", PartRow("O'Brien")))
        ' The quote in O'Brien is doubled inside the N literal to find the inserted row.
        Dim r As DataRow = sql.GetRow(oConn, "cust", "Name = N'O''Brien'")
        ' Code was not among the row's columns, so it stays NULL.
        Assert.True(IsDBNull(r("Code")) And IsDBNull(r("Datetime0")))
    End Sub

    <Fact>
    Public Sub SQLUpdateSetsTheRowsColumnsWithQuoteAndNullDate()
        ' Only Name and Datetime0 are in the row, so Qty keeps 2, Datetime0 becomes NULL and row B
        ' is untouched.
        Assert.Equal(1, sql.SQLUpdate(oConn, "cust", PartRow("Anh's"), "Code = 'A'"))
        Dim r As DataRow = sql.GetRow(oConn, "cust", "Code = 'A'")
        Assert.Equal(New Object() {"A", "Anh's", 2, DBNull.Value}, New Object() {r("Code"), r("Name"), r("Qty"), r("Datetime0")})
        Assert.Equal("Binh", sql.GetValue(oConn, "cust", "Name", "Code = 'B'"))
    End Sub

    <Fact>
    Public Sub SQLDeleteWithAndWithoutKey()
        Assert.Equal(1, sql.SQLDelete(oConn, "cust", "Code = 'A'"))
        Assert.Equal("B", Retrieve("SELECT Code FROM cust").Rows(0)("Code"))
        ' An empty condition deletes every row, and only B is left, so the count is 1.
        Assert.Equal(1, sql.SQLDelete(oConn, "cust", ""))
        Assert.Equal(0, Retrieve("SELECT * FROM cust").Rows.Count)
    End Sub

    <Fact>
    Public Sub GetRowAndGetValueFoundAndNotFound()
        Assert.Equal("Binh", sql.GetRow(oConn, "cust", "Code = 'B'")("Name"))
        ' GetRow and GetValue both return Nothing when no row matches.
        Assert.Null(sql.GetRow(oConn, "cust", "Code = 'Z'"))
        Assert.Equal(2.25, sql.GetValue(oConn, "cust", "Price", "Code = 'B'"))
        Assert.Null(sql.GetValue(oConn, "cust", "Price", "Code = 'Z'"))
    End Sub

    <Fact>
    Public Sub SQLExecuteCountsRowsAndRaisesErrors()
        ' Both rows are counted. A's Qty goes from 2 to 3.
        Assert.Equal(2, sql.SQLExecute(oConn, "UPDATE cust SET Qty = Qty + 1"))
        Assert.Equal(3, sql.GetValue(oConn, "cust", "Qty", "Code = 'A'"))
        ' The server's error reaches the caller as a SqlException.
        Assert.Throws(Of System.Data.SqlClient.SqlException)(Sub() sql.SQLExecute(oConn, "UPDATE nowhere SET Qty = 1"))
    End Sub

    <Fact>
    Public Sub AppendBlankOrderAndFilterOnTheView()
        Dim v As New DataView(Retrieve("SELECT * FROM cust"))
        ' Descending Qty puts B (5) before A (2).
        sql.SetOrderTo("Qty DESC", v)
        Assert.Equal("B", v(0)("Code"))
        ' The filter replaces the order's effect on membership: only A is active.
        sql.SetFilterTo("Active = True", v)
        Assert.Equal("A", v(0)("Code"))
        Assert.Equal(1, v.Count)
        Dim r As DataRow = sql.AppendBlank(v)
        Assert.Same(v.Table, r.Table)
        ' The blank row is added to the view's own table and shows in the view even under the
        ' filter.
        Assert.Equal(2, v.Count)
    End Sub
End Class

' The rules the SQL above is written with.
Public Class SqlRuleTests
    <Fact>
    Public Sub ConvertVS2SQLTypeWritesEachTypeAndItsNull()
        ' Strings take ConvertQMC2SQL's form with its leading space. A null string becomes an
        ' empty literal without N.
        Assert.Equal(" N'x'", sql.ConvertVS2SQLType("x", "System.String"))
        Assert.Equal("''", sql.ConvertVS2SQLType(DBNull.Value, "System.String"))
        Assert.Equal("2.5", sql.ConvertVS2SQLType(2.5, "System.Double"))
        ' Under de-DE the fraction is still written with a period.
        InCulture("de-DE", Sub() Assert.Equal("2.5", sql.ConvertVS2SQLType(2.5, "System.Double")))
        Assert.Equal("0", sql.ConvertVS2SQLType(DBNull.Value, "System.Int32"))
        Assert.Equal("1", sql.ConvertVS2SQLType(True, "System.Boolean"))
        Assert.Equal("0", sql.ConvertVS2SQLType(DBNull.Value, "System.Boolean"))
        ' Dates are written as 'yyyyMMdd HH:mm:ss', as in 31 January 2024 10:11:12 becoming
        ' '20240131 10:11:12'.
        Assert.Equal("'20240131 10:11:12'", sql.ConvertVS2SQLType(#1/31/2024 10:11:12 AM#, "System.DateTime"))
        Assert.Equal("Convert(DateTime, NULL)", sql.ConvertVS2SQLType(DBNull.Value, "System.DateTime"))
        ' An empty type name writes the value as it stands.
        Assert.Equal("7", sql.ConvertVS2SQLType(7, ""))
        Assert.Equal("'00000000-0000-0000-0000-000000000000'", sql.ConvertVS2SQLType(Guid.Empty, "System.Guid"))
        ' Byte arrays become 0x followed by two hex digits per byte.
        Assert.Equal("0x00FF", sql.ConvertVS2SQLType(New Byte() {0, 255}, "System.Byte[]"))
        Assert.Equal("NULL", sql.ConvertVS2SQLType(DBNull.Value, "System.Byte[]"))
    End Sub

    <Fact>
    Public Sub ConvertQMC2SQLJoinsQuotesWithChar39()
        Assert.Equal(" N'abc'", sql.ConvertQMC2SQL("abc"))
        ' Each apostrophe splits the text into N'' pieces joined by + CHAR(39)+. The last join
        ' carries an extra space.
        Assert.Equal("N'Ơ' + CHAR(39)+  N'Brien'", sql.ConvertQMC2SQL("Ơ'Brien"))
        Assert.Equal("N'a' + CHAR(39)+ N'b' + CHAR(39)+  N'c'", sql.ConvertQMC2SQL("a'b'c"))
        ' A lone apostrophe gives two empty N'' pieces.
        Assert.Equal("N'' + CHAR(39)+  N''", sql.ConvertQMC2SQL("'"))
    End Sub
End Class
