''' <summary>
''' Checks that the SetDatetime routines of saveformlist, DirLib2, saveformVC and DirLib fill a
''' row's creation pair (Datetime0, User_id0) and change pair (Datetime2, User_id2). View rebuilds
''' table khdt with an all-null row A and a row B stamped by OLD, and returns the retrieved table's
''' DefaultView. Each test stamps rows of that view in New or Edit mode and expects user "1" and a
''' time within the last minute.
''' </summary>
Public Class DatetimeTests
    Inherits WithSettings

    ' A table with the stamp columns, read into a view through the library's own connection.
    Private Function View(ByVal appConn As SQLiteConnection) As DataView
        ' Dropped and rebuilt on every call, so each test starts from the same two rows whatever
        ' an earlier test wrote.
        sqlite.SQLExecute(appConn, "DROP TABLE IF EXISTS khdt; CREATE TABLE khdt (ma TEXT, Datetime0 DATETIME, Datetime2 DATETIME, User_id0 TEXT, User_id2 TEXT);" &
                          "INSERT INTO khdt VALUES ('A', NULL, NULL, NULL, NULL), ('B', '2020-01-02 03:04:05', '2020-01-02 03:04:05', 'OLD', 'OLD')")
        Dim ds As New DataSet
        ' ORDER BY ma makes dv(0) row A and dv(1) row B, which EditStampsTheChange relies on.
        sqlite.SQLRetrieve(appConn, "SELECT * FROM khdt ORDER BY ma", "khdt", ds)
        Return ds.Tables("khdt").DefaultView
    End Function

    <Fact>
    Public Sub NewRecordGetsBothStamps()
        Dim appConn = getcon.GetConn()
        Dim dv = View(appConn)
        ' Both routines get identical checks; each pass appends its own blank row and stamps only
        ' that last row.
        Dim aSet As Action(Of SQLiteConnection, DataRowView, String)() = {AddressOf saveformlist.SetDatetime, AddressOf Dirlib.DirLib2.SetDatetime}
        For Each SetDatetime In aSet
            sqlite.AppendBlank(dv)
            Dim r = dv(dv.Count - 1)
            SetDatetime(appConn, r, "New")
            Assert.InRange(CDate(r("Datetime0")), Now.AddMinutes(-1), Now)
            Assert.Equal(r("Datetime0"), r("Datetime2"))
            Assert.Equal("1", r("User_id0")) : Assert.Equal("1", r("User_id2"))
        Next
    End Sub

    <Fact>
    Public Sub EditStampsTheChange()
        Dim appConn = getcon.GetConn()
        Dim dv = View(appConn)
        ' saveformVC fills a null creation pair; DirLib leaves it alone.
        saveformVC.SetDatetime(appConn, dv(0), "Edit")
        Dirlib.DirLib.SetDatetime(appConn, dv(1), "Edit")
        Assert.InRange(CDate(dv(0)("Datetime0")), Now.AddMinutes(-1), Now)
        Assert.Equal("1", dv(0)("User_id0"))
        Assert.Equal(#1/2/2020 3:04:05 AM#, dv(1)("Datetime0")) : Assert.Equal("OLD", dv(1)("User_id0"))
        Assert.InRange(CDate(dv(1)("Datetime2")), Now.AddMinutes(-1), Now)
        Assert.Equal("1", dv(1)("User_id2"))
    End Sub
End Class
