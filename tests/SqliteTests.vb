' sqlite: the data helpers on the application database.
Public Class SqliteTests
    Inherits WithSettings

    ' A customer table, and a row that holds only some of its columns (not the first).
    Private Function NewCustomers(ByVal cn As SQLiteConnection) As DataRow
        ' The table is dropped first so a repeat run starts empty. Column so has a default of 7
        ' and is absent from the row, so inserts must leave it out.
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS cust; CREATE TABLE cust (so INTEGER DEFAULT 7, ma TEXT, ten TEXT, ngay DATETIME, ok BOOLEAN)")
        Dim t As New DataTable
        ' The row's columns are in a different order from the table's, so the helpers must match
        ' them by name.
        t.Columns.Add("ten") : t.Columns.Add("ma") : t.Columns.Add("ngay", GetType(Date)) : t.Columns.Add("ok", GetType(Boolean))
        Return t.Rows.Add("O'Brien's", "C1", #1/2/2024#, True)
    End Function

    <Fact> Public Sub InsertUpdateRetrieveDelete()
        Dim cn = getcon.GetConn()
        Dim r = NewCustomers(cn)
        Assert.Equal(1, sqlite.SQLInsert(cn, "cust", r))
        r("ma") = "C2" : r("ten") = "An" : r("ngay") = #3/4/2025# : r("ok") = False
        ' The same row object is inserted again after its values change, giving a second customer
        ' C2.
        Assert.Equal(1, sqlite.SQLInsert(cn, "cust", r))
        Dim ds As New DataSet
        sqlite.SQLRetrieve(cn, "SELECT * FROM cust ORDER BY ma", "cust", ds)
        Dim t = ds.Tables("cust")
        Assert.Equal(2, t.Rows.Count)
        ' The default 7 comes back as an Int64 (7L).
        Assert.Equal(7L, t.Rows(0)("so"))
        Assert.Equal("O'Brien's", t.Rows(0)("ten"))
        Assert.Equal(#1/2/2024#, t.Rows(0)("ngay"))
        Assert.Equal(True, t.Rows(0)("ok"))
        ' The new name ends in an apostrophe and holds a non-ASCII letter.
        r("ten") = "Bình'" : r("ok") = True
        Assert.Equal(1, sqlite.SQLUpdate(cn, "cust", r, "ma = 'C2'"))
        Dim row As DataRow = sqlite.GetRow(cn, "cust", "ma = 'C2'")
        Assert.Equal("Bình'", row("ten"))
        Assert.Equal(#3/4/2025#, row("ngay"))
        Assert.Equal(True, row("ok"))
        Assert.Equal("O'Brien's", sqlite.GetValue(cn, "cust", "ten", "ma = 'C1'"))
        Assert.Null(sqlite.GetRow(cn, "cust", "ma = 'C9'"))
        Assert.Null(sqlite.GetValue(cn, "cust", "ten", "ma = 'C9'"))
        Assert.Equal(1, sqlite.SQLDelete(cn, "cust", "ma = 'C1'"))
        ' With only C1 deleted, the empty condition removes the last row.
        Assert.Equal(1, sqlite.SQLDelete(cn, "cust", ""))
        ' GetValue takes an expression as its column, and COUNT(*) comes back as a Long.
        Assert.Equal(0L, sqlite.GetValue(cn, "cust", "COUNT(*)", "1=1"))
    End Sub

    ' A null date, a date's time of day, a fraction where the culture writes a decimal comma, and a blob.
    <Fact> Public Sub NullDateTimeFractionAndBlobKeepTheirValues()
        Dim cn = getcon.GetConn()
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS val; CREATE TABLE val (ma TEXT, ngay DATETIME, tien NUMERIC, anh BLOB)")
        Dim t As New DataTable
        t.Columns.Add("ma") : t.Columns.Add("ngay", GetType(Date)) : t.Columns.Add("tien", GetType(Double)) : t.Columns.Add("anh", GetType(Byte()))
        ' All three writes run under de-DE, where 1.5 would otherwise be written "1,5".
        InCulture("de-DE", Sub()
                               sqlite.SQLInsert(cn, "val", t.Rows.Add("A", DBNull.Value, 1.5, New Byte() {0, 1, 255}))
                               sqlite.SQLInsert(cn, "val", t.Rows.Add("B", #1/2/2024 10:11:12 AM#, 2.25, DBNull.Value))
                               ' Row A is written again with its own values, so its null date and
                               ' blob must survive an update too.
                               sqlite.SQLUpdate(cn, "val", t.Rows(0), "ma = 'A'")
                           End Sub)
        Dim a = sqlite.GetRow(cn, "val", "ma = 'A'"), b = sqlite.GetRow(cn, "val", "ma = 'B'")
        Assert.True(IsDBNull(a("ngay")))
        ' The NUMERIC column reads back as Decimal, so 1.5 is compared as 1.5D.
        Assert.Equal(1.5D, a("tien"))
        Assert.Equal(New Byte() {0, 1, 255}, a("anh"))
        Assert.Equal(#1/2/2024 10:11:12 AM#, b("ngay"))
        Assert.Equal(2.25D, b("tien"))
    End Sub

    <Fact> Public Sub ValidCodeExactAndPrefix()
        Dim cn = getcon.GetConn()
        ' In exact mode a code already in dmkh is invalid for "New" but valid when it equals the
        ' code being edited (the fifth argument).
        Assert.False(sqlite.isValidCode(cn, "KH01", "ma_kh", "dmkh", "New", False))
        Assert.True(sqlite.isValidCode(cn, "KH0", "ma_kh", "dmkh", "New", False))
        Assert.True(sqlite.isValidCode(cn, "KH01", "ma_kh", "dmkh", "KH01", False))
        Assert.False(sqlite.isValidCode(cn, "KH01", "ma_kh", "dmkh", "KH02", False))
        ' In prefix mode a code is invalid if it is a prefix of an existing code or has one as its
        ' prefix. KH0 prefixes KH01 and KH01 prefixes KH015.
        Assert.False(sqlite.isValidCode(cn, "KH0", "ma_kh", "dmkh", "New", True))
        Assert.False(sqlite.isValidCode(cn, "KH015", "ma_kh", "dmkh", "New", True))
        Assert.True(sqlite.isValidCode(cn, "KH03", "ma_kh", "dmkh", "New", True))
        ' The edited code KH01 is excluded, so KH015 passes. KH0 still fails against KH02.
        Assert.True(sqlite.isValidCode(cn, "KH015", "ma_kh", "dmkh", "KH01", True))
        Assert.False(sqlite.isValidCode(cn, "KH0", "ma_kh", "dmkh", "KH01", True))
    End Sub

    <Fact> Public Sub AppendOrderFilter()
        Dim ds As New DataSet
        sqlite.SQLRetrieve(getcon.GetConn(), "SELECT * FROM dmkh", "dmkh", ds)
        Dim dv As New DataView(ds.Tables("dmkh"))
        Dim r = sqlite.AppendBlank(dv)
        ' The blank row is the third in the view, hence dv(2), and EndEdit commits it to the
        ' table.
        r("ma_kh") = "KH00" : dv(2).EndEdit()
        Assert.Equal(3, dv.Table.Rows.Count)
        sqlite.SetOrderTo("ma_kh DESC", dv)
        Assert.Equal("KH02", dv(0)("ma_kh"))
        ' The descending order stays in force, so KH01 comes before KH00.
        sqlite.SetFilterTo("ma_kh < 'KH02'", dv)
        Assert.Equal(2, dv.Count)
        Assert.Equal("KH00", dv(1)("ma_kh"))
    End Sub
End Class
