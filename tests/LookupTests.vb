' lookup.Lookup: direct match, no candidates, and the dialog with its filter, type-ahead and return.
Public Class LookupTests
    Inherits WithSettings

    ''' <summary>
    ''' Shared because the OnDialog handlers call it; it sets field, operator and value, clicks
    ''' Filter and checks how many rows remain.
    ''' </summary>
    Private Shared Sub Filter(ByVal nField As Integer, ByVal cOpr As String, ByVal cValue As String, ByVal nRows As Integer)
        lookup.cboLookup.SelectedIndex = nField : lookup.cboOpr.Text = cOpr : lookup.txtValue.Text = cValue
        lookup.cmdFilter.PerformClick()
        Assert.Equal(nRows, lookup.dv.Count)
    End Sub

    <Fact> Public Sub ByLookupCode()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn()
        ' An exact code that passes both filters returns its row at once, without a dialog.
        Assert.Equal("Công ty An Phát", lookup.Lookup(sys, cn, "dmkh", "KH01", "1=1", "1=1")("ten_kh"))
        ' The filter leaves only KH09, which is absent, so Lookup returns Nothing; the table name
        ' works in either case.
        Assert.Null(lookup.Lookup(sys, cn, "DMKH", "KH01", "ma_kh = 'KH09'", "1=1"))
        ' The handler is registered before Lookup opens its dialog for the unmatched code KH015.
        OnDialog(Sub(f)
                     Assert.Equal("Danh mục khách hàng", f.Text)
                     Assert.Equal(1, lookup.grdLookup.CurrentRowIndex)
                     Assert.Equal(0, lookup.cboLookup.SelectedIndex)
                     Assert.Equal(-1, lookup.cboOpr.SelectedIndex)
                     Dim cols = lookup.grdLookup.TableStyles(0).GridColumnStyles
                     Assert.Equal("Mã", cols(0).HeaderText)
                     Assert.Equal("ten_kh", cols(1).MappingName)
                     ' Type-ahead in lower case still finds KH01, and Return hands that row back
                     ' as Lookup's result.
                     XdoOn(f, "type kh01", "key Return")
                 End Sub)
        Assert.Equal("KH01", lookup.Lookup(sys, cn, "DMKH", "KH015", "1=1", "1=1")("ma_kh"))
        Rethrow()
        ' Closed without choosing, the dialog gives no row.
        OnDialog(Sub(f) f.Close())
        Assert.Null(lookup.Lookup(sys, cn, "DMKH", "KH015", "1=1", "1=1"))
        Rethrow()
    End Sub

    ' The code checks of DirLib and DirLib2: a code in any of the tables named, and a code taken
    ' but for the record's own.
    <Fact> Public Sub CodeExistsAndIsValid()
        Dim cn = getcon.GetConn()
        ' Delegate arrays let DirLib and DirLib2 run identical checks.
        Dim aExists As Func(Of SQLiteConnection, String, String, String, Boolean)() = {AddressOf Dirlib.DirLib.isExists, AddressOf Dirlib.DirLib2.isExists}
        Dim aValid As Func(Of SQLiteConnection, String, String, String, String, Boolean, Object)() = {AddressOf Dirlib.DirLib.isValidCode, AddressOf Dirlib.DirLib2.isValidCode}
        For i = 0 To 1
            Assert.True(aExists(i)(cn, "KH02", "ma_kh", "dmkh"))
            Assert.False(aExists(i)(cn, "KH09", "ma_kh", "dmkh"))
            ' Codes arrive quoted: in New mode a taken code is invalid and a free one valid; when
            ' editing 'KH01', keeping it is valid but switching to KH02, another row's code, is
            ' not.
            Assert.False(aValid(i)(cn, "'KH01'", "ma_kh", "dmkh", "New", False))
            Assert.True(aValid(i)(cn, "'KH09'", "ma_kh", "dmkh", "New", False))
            Assert.True(aValid(i)(cn, "'KH01'", "ma_kh", "dmkh", "'KH01'", False))
            Assert.False(aValid(i)(cn, "'KH02'", "ma_kh", "dmkh", "'KH01'", False))
        Next
    End Sub

    <Fact> Public Sub ColumnsFiltersAndSelect()
        Dim cn = getcon.GetConn()
        ' One column of each kind (text, numeric, datetime, boolean) so each column style can be
        ' checked.
        sqlite.SQLExecute(cn, "DROP TABLE IF EXISTS lk; CREATE TABLE lk (ma TEXT, ten TEXT, tien NUMERIC, ngay DATETIME, ok BOOLEAN);" &
            "INSERT INTO lk VALUES ('A1','Lan',50,'2024-07-03',1), ('B2','Bình',150,'2024-03-07',0), ('C3','Hoa',250,'2024-07-04',1)")
        OnDialog(Sub(f)
                     Dim cols = lookup.grdLookup.TableStyles(0).GridColumnStyles
                     ' The numeric tien column is right-aligned, and its header "Tiền" comes out
                     ' as "Tiền.".
                     Assert.Equal(HorizontalAlignment.Right, cols(2).Alignment)
                     Assert.Equal("Tiền.", cols(2).HeaderText)
                     ' The "~ok" field becomes a DataGridBoolColumn mapped to plain "ok".
                     Assert.Equal("ok", CType(cols(4), DataGridBoolColumn).MappingName)
                     Assert.Equal(1, lookup.grdLookup.CurrentRowIndex)
                     Assert.Equal(1, lookup.cboLookup.SelectedIndex)
                     Assert.Equal("LIKE", lookup.cboOpr.Text)
                     ' LIKE with AN keeps only Lan, so it matches inside the text and ignores
                     ' case; = with h keeps one row of the three.
                     Filter(1, "LIKE", "AN", 1)
                     Filter(1, "=", "h", 1)
                     ' tien > 100 keeps 150 and 250, so two rows remain.
                     Filter(2, ">", "100", 2)
                     ' The typed value is read day first, so it matches A1's stored date rather
                     ' than B2's.
                     Filter(3, "=", "03/07/2024", 1)
                     Assert.Equal("A1", lookup.dv(0)("ma"))
                     ' An empty value on field 0 clears the filter and brings back all three rows.
                     Filter(0, "=", "", 3)
                     Filter(4, "=", "true", 2)
                     ' Leaving the value box refilters without Filter being clicked: ok = false
                     ' keeps only B2.
                     lookup.txtValue.Focus() : lookup.txtValue.Text = "false" : lookup.cboOpr.Focus()
                     Assert.Equal(1, lookup.dv.Count)
                     lookup.cboLookup.SelectedIndex = 0
                     lookup.txtValue.Focus() : lookup.txtValue.Text = "B" : lookup.cboOpr.Focus()
                     Assert.Equal(1, lookup.dv.Count)
                     ' The last button hands the row under the cursor back as Lookup's result,
                     ' which must be B2.
                     f.Controls.OfType(Of Button).Last.PerformClick()
                 End Sub)
        Dim r = lookup.Lookup(cn, "B", "ma", "lk", "ma", "1=1", "1=1", "ma,ten,tien,ngay,~ok", "Mã,Tên,Tiền,Ngày,Có",
                              "@,@,#0,dd/MM/yyyy,@", "50,100,80,80,30", "LK", 2, 1)
        Rethrow()
        Assert.Equal("B2", r("ma"))
    End Sub

    ' A DirLib2 code box with sKeyIn narrows the list to the names holding the typed text; Enter
    ' on its last row fills that row.
    <Fact> Public Sub EnterReturnsTheRowUnderTheCursorOfANarrowedList()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn()
        ' Three more names containing Hoa; Finally deletes every code above KH02, so dmkh keeps
        ' only its two fixed rows.
        sqlite.SQLExecute(cn, "INSERT INTO dmkh VALUES ('KH03', 'Hoa'), ('KH04', 'Cửa hàng Hoa'), ('KH05', 'Hoa Mai')")
        Try
            Dim f As New Form, txt As New TextBox With {.Name = "txtMa", .Tag = "CSEARCH"}, lbl As New Label
            Dim nxt As New TextBox With {.Name = "txtNext"}, cmd As New Button With {.Name = "cmdCancel"}
            f.Controls.AddRange({txt, lbl, nxt, cmd})
            Dim o As New Dirlib.DirLib2(txt, lbl, sys, cn, "dmkh", "ma_kh", "ten_kh", "DMKH", "1=1", False, cmd, "ten_kh")
            f.Show()
            ' The narrowed list holds KH03, KH04 and KH05 in that order; two Downs from the first
            ' row reach Hoa Mai, and Return fills it.
            OnDialog(Sub(d) XdoOn(d, "key Down Down Return"))
            ' Typing and then leaving the box is what starts the search.
            txt.Focus() : txt.Text = "Hoa" : nxt.Focus()
            Rethrow()
            Assert.Equal("KH05|Hoa Mai", txt.Text & "|" & lbl.Text)
            f.Close()
        Finally
            sqlite.SQLExecute(cn, "DELETE FROM dmkh WHERE ma_kh > 'KH02'")
        End Try
    End Sub

    ' DirLib and DirLib2 code boxes on a shown form: focus leaves the box for txtNext (or cmdCancel).
    <Fact> Public Sub CodeBoxes()
        Dim sys = getcon.GetSyscon(), cn = getcon.GetConn()
        Dim f As New Form, txt As New TextBox With {.Name = "txtMa", .Text = "kh02"}, lbl As New Label
        Dim txt2 As New TextBox With {.Name = "txtMa2"}, lbl2 As New Label
        Dim nxt As New TextBox With {.Name = "txtNext"}, cmd As New Button With {.Name = "cmdCancel"}
        f.Controls.AddRange({txt, lbl, txt2, lbl2, nxt, cmd})
        ' Built with text "kh02" already in the box, the label is filled at once, matching the
        ' code whatever its case.
        Dim o As New Dirlib.DirLib(txt, lbl, sys, cn, "dmkh", "ma_kh", "ten_kh", "DMKH", "1=1", True, cmd)
        Dim o2 As New Dirlib.DirLib2(txt2, lbl2, sys, cn, "dmkh", "ma_kh", "ten_kh", "DMKH", "ma_kh LIKE 'X%'", False, cmd)
        Assert.Equal("Công ty Bình Minh", lbl.Text)
        f.Show()
        Dim Leave = Sub(t As TextBox, c As String, n As Control)
                        t.Focus() : t.Text = c : n.Focus()
                    End Sub
        Leave(txt, "KH01", nxt)
        Assert.Equal("KH01|Công ty An Phát", txt.Text & "|" & lbl.Text)
        ' An empty code clears both the box and the label.
        Leave(txt, "", nxt)
        Assert.Equal("|", txt.Text & "|" & lbl.Text)
        ' Leaving toward cmdCancel skips the check: "zz" stays and no dialog opens.
        Leave(txt, "zz", cmd)
        Assert.Equal("zz", txt.Text)
        ' KH1 matches nothing, so a dialog opens; its last button returns KH02 here.
        OnDialog(Sub(d) d.Controls.OfType(Of Button).Last.PerformClick())
        Leave(txt, "KH1", nxt)
        Rethrow()
        Assert.Equal("KH02|Công ty Bình Minh", txt.Text & "|" & lbl.Text)
        OnDialog(Sub(d) d.Controls.OfType(Of Button).Last.PerformClick())
        txt.Text = "KH0"
        ' A double click on the box opens the dialog for "KH0"; the loop then pumps messages for
        ' about half a second so the clicks are handled.
        XdoOn(f, "mousemove --window " & txt.Handle.ToString & " 5 5 click --repeat 2 --delay 80 1")
        For i = 1 To 50 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        Rethrow()
        Assert.Equal("KH01|Công ty An Phát", txt.Text & "|" & lbl.Text)
        ' Without the CSEARCH tag, KH01 stays even though the filter allows only codes starting
        ' with X; with the tag, the same code is cleared.
        Leave(txt2, "KH01", nxt)
        Assert.Equal("KH01", txt2.Text)
        txt2.Tag = "CSEARCH"
        Leave(txt2, "KH01", nxt)
        Assert.Equal("|", txt2.Text & "|" & lbl2.Text)
        f.Close()
    End Sub
End Class
