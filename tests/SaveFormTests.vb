' saveformlist and saveformVC: saving and deleting a form's records on a customer table.
Public Class SaveFormTests
    Inherits WithSettings

    Private Function Customers(ByVal cn As SQLiteConnection) As DataView
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS kh; CREATE TABLE kh (ma TEXT, ten TEXT, so NUMERIC, ngay DATETIME, ok BOOLEAN," &
            " Datetime0 DATETIME, Datetime2 DATETIME, User_id0 TEXT, User_id2 TEXT); INSERT INTO kh (ma, ten) VALUES ('C1', 'An'), ('C2', 'Bình')")
        Dim ds As New DataSet
        sqlite.SQLRetrieve(cn, "SELECT * FROM kh ORDER BY ma", "kh", ds)
        Return New DataView(ds.Tables("kh"))
    End Function

    ' The dialog's label text, then the button that gives the result asked for.
    Private Shared Sub Answer(ByVal cText As String, ByVal nResult As DialogResult)
        OnDialog(Sub(d)
                                 Assert.Equal(cText, d.Controls.OfType(Of Label).First.Text)
                                 d.Controls.OfType(Of Button).First(Function(b) b.DialogResult = nResult).PerformClick()
                             End Sub)
    End Sub

    <Fact> Public Sub SaveFormDirAndDelete()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn(), dv = Customers(cn)
        Dim o As New saveformlist(sys, cn, "ma", "kh", "", "Edit", dv, 1)
        Assert.Equal(" 'C2'", saveformlist.strOldCode)
        Dim f As New Form, txt As New TextBox With {.Name = "txtMa", .Tag = "FCNB", .Text = "C3"}
        Dim cbo As New ComboBox With {.Name = "cboTen", .Tag = "FCNB", .Text = "x"}
        f.Controls.AddRange({txt, cbo})
        f.Show()
        Answer("Không được để trống!", DialogResult.OK)
        saveformlist.SaveFormDir(f, "'C3'")
        Rethrow()
        Assert.Equal("", cbo.Text)
        Assert.True(f.Visible)
        f.Controls.Remove(cbo)
        Assert.Throws(Of SQLiteException)(Sub() saveformlist.SaveFormDir(f, "'C3'"))
        f.Close()
        Answer("Có chắc xóa không?", DialogResult.No)
        saveformlist.dirDelete()
        Assert.Equal(2, dv.Count)
        Answer("Có chắc xóa không?", DialogResult.Yes)
        saveformlist.dirDelete()
        Rethrow()
        Assert.Equal("C1", sqlite.GetValue(cn, "kh", "group_concat(ma)", "1=1"))
        Assert.Equal(1, dv.Count)
    End Sub

    <Fact> Public Sub SaveFormVoucherAndDetail()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn()
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS ct; CREATE TABLE ct (so_ct TEXT, stt TEXT, ma_vt TEXT);" &
            "INSERT INTO ct VALUES ('PT1', '001', 'old'), ('PT1', '002', 'old'), ('PT9', '001', 'keep')")
        Dim ph As New DataTable : ph.Columns.Add("so_ct") : ph.Rows.Add("PT1")
        Dim v As New saveformVC(sys, cn, "so_ct", "ph", "", "Edit", "", New DataView(ph), 0)
        Dim f As New Form, txt As New TextBox With {.Name = "txtSo_ct", .Tag = "FCNB"}
        f.Controls.Add(txt)
        Answer("Không được để trống!", DialogResult.OK)
        saveformVC.SaveFormVoucher(f, "")
        Rethrow()
        txt.Text = "PT1"
        Assert.Throws(Of SQLiteException)(Sub() saveformVC.SaveFormVoucher(f, "'PT1'"))
        Dim ct As New DataTable : ct.Columns.Add("stt") : ct.Columns.Add("ma_vt")
        ct.Columns.Add("so_ct") : ct.Rows.Add("", "A") : ct.Rows.Add("009", "B") : ct.Rows.Add(Nothing, "C")
        Dim d As New saveformVC(sys, cn, "so_ct", "stt", "PT2", "ct", "", "Edit", New DataView(ct))
        saveformVC.SaveFormVoucherDetail()
        Assert.Equal("PT2001A,PT2002B,PT2003C,PT9001keep", sqlite.GetValue(cn, "(SELECT * FROM ct ORDER BY so_ct, stt)", "group_concat(so_ct || stt || ma_vt)", "1=1"))
    End Sub
End Class
