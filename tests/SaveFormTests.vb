' saveformlist and saveformVC: saving and deleting a form's records on a customer table.
Public Class SaveFormTests
    Inherits WithSettings

    Private Function Customers(ByVal cn As SQLiteConnection) As DataView
        ' The table is dropped and rebuilt on each call, so every test starts from C1 and C2 with
        ' the rest of their columns empty.
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS kh; CREATE TABLE kh (ma TEXT, ten TEXT, so NUMERIC, ngay DATETIME, ok BOOLEAN," &
            " Datetime0 DATETIME, Datetime2 DATETIME, User_id0 TEXT, User_id2 TEXT); INSERT INTO kh (ma, ten) VALUES ('C1', 'An'), ('C2', 'Bình')")
        Dim ds As New DataSet
        sqlite.SQLRetrieve(cn, "SELECT * FROM kh ORDER BY ma", "kh", ds)
        Return New DataView(ds.Tables("kh"))
    End Function

    ' The dialog's label text, then the button that gives the result asked for.
    Private Shared Sub Answer(ByVal cText As String, ByVal nResult As DialogResult)
        ' The label text is asserted inside the dialog, and then the button giving nResult is
        ' clicked to close it.
        OnDialog(Sub(d)
                                 Assert.Equal(cText, d.Controls.OfType(Of Label).First.Text)
                                 d.Controls.OfType(Of Button).First(Function(b) b.DialogResult = nResult).PerformClick()
                             End Sub)
    End Sub

    <Fact> Public Sub SaveFormDirAndDelete()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn(), dv = Customers(cn)
        ' This constructor takes the empty string before the mode, and the last argument 1 is the
        ' view position of C2.
        Dim o As New saveformlist(sys, cn, "ma", "kh", "", "Edit", dv, 1)
        ' The old code is kept as a quoted literal with a leading space, taken from row 1's key.
        Assert.Equal(" 'C2'", saveformlist.strOldCode)
        Dim f As New Form, txt As New TextBox With {.Name = "txtMa", .Tag = "FCNB", .Text = "C3"}
        Dim cbo As New ComboBox With {.Name = "cboTen", .Tag = "FCNB", .Text = "x"}
        f.Controls.AddRange({txt, cbo})
        f.Show()
        Answer("Không được để trống!", DialogResult.OK)
        ' Here the new key is passed already quoted, unlike the ORA forms, which take the bare
        ' code.
        saveformlist.SaveFormDir(f, "'C3'")
        Rethrow()
        ' The refused save clears the text of the required combo, because no item was chosen, and
        ' leaves the form visible.
        Assert.Equal("", cbo.Text)
        Assert.True(f.Visible)
        ' Not required, the combo with nothing chosen stores ""; the record found by its old key takes the new one.
        cbo.Tag = "FC"
        saveformlist.SaveFormDir(f, "'C3'")
        Assert.False(f.Visible)
        ' A sorted subquery is passed as the table, so group_concat joins the codes in order.
        Assert.Equal("C1An,C3", sqlite.GetValue(cn, "(SELECT * FROM kh ORDER BY ma)", "group_concat(ma || ten)", "1=1"))
        Answer("Có chắc xóa không?", DialogResult.No)
        ' Answering No leaves both the view and the table untouched.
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
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS ph; CREATE TABLE ph (so_ct TEXT, ten TEXT); INSERT INTO ph VALUES ('PT0', 'a'), ('PT1', 'b')")
        Dim ph As New DataSet : sqlite.SQLRetrieve(cn, "SELECT * FROM ph ORDER BY so_ct", "ph", ph)
        ' Edit mode on view row 1 makes PT1 the voucher that is replaced.
        Dim v As New saveformVC(sys, cn, "so_ct", "ph", "", "Edit", "", New DataView(ph.Tables("ph")), 1)
        Dim f As New Form, txt As New TextBox With {.Name = "txtSo_ct", .Tag = "FCNB"}
        f.Controls.AddRange({txt, New ComboBox With {.Name = "cboTen", .Tag = "FC"}})
        Answer("Không được để trống!", DialogResult.OK)
        saveformVC.SaveFormVoucher(f, "")
        Rethrow()
        Answer("Số chứng từ đã có!", DialogResult.OK)
        txt.Text = "PT0"
        ' PT0 is already taken by another voucher, so the save is refused.
        saveformVC.SaveFormVoucher(f, "'PT0'")
        Rethrow()
        txt.Text = "PT2"
        saveformVC.SaveFormVoucher(f, "'PT2'")
        ' PT1 becomes PT2 and its name is cleared by the combo with nothing chosen, while PT0 is
        ' untouched.
        Assert.Equal("PT0a,PT2", sqlite.GetValue(cn, "(SELECT * FROM ph ORDER BY so_ct)", "group_concat(so_ct || ten)", "1=1"))
        Dim ct As New DataTable : ct.Columns.Add("stt") : ct.Columns.Add("ma_vt")
        ' The detail lines bring an empty number, 009 and Nothing as their line numbers.
        ct.Columns.Add("so_ct") : ct.Rows.Add("", "A") : ct.Rows.Add("009", "B") : ct.Rows.Add(Nothing, "C")
        Dim d As New saveformVC(sys, cn, "so_ct", "stt", "PT2", "ct", "", "Edit", New DataView(ct))
        saveformVC.SaveFormVoucherDetail()
        ' The lines are renumbered 001 to 003 in view order whatever they held, PT1's old lines
        ' are gone, and PT9's line stays as it was.
        Assert.Equal("PT2001A,PT2002B,PT2003C,PT9001keep", sqlite.GetValue(cn, "(SELECT * FROM ct ORDER BY so_ct, stt)", "group_concat(so_ct || stt || ma_vt)", "1=1"))
        ' A line that can't be written (its number is taken) is told to the user.
        sqlite.SQLExecute(cn, "CREATE UNIQUE INDEX ct_so ON ct (so_ct, stt)")
        ' In New mode the same three lines are written again, and the unique index refuses the
        ' clash with the existing PT2 lines.
        d = New saveformVC(sys, cn, "so_ct", "stt", "PT2", "ct", "", "New", New DataView(ct))
        Dim cSaid As String = ""
        OnDialog(Sub(a)
                     cSaid = a.Controls.OfType(Of Label).First.Text
                     a.Controls.OfType(Of Button).First.PerformClick()
                 End Sub)
        saveformVC.SaveFormVoucherDetail()
        Rethrow()
        ' The dialog shows the database's own error text, which names the UNIQUE constraint.
        Assert.Contains("UNIQUE", cSaid)
    End Sub
End Class
