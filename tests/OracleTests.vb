' The Oracle helpers on the stand-in: each test opens a fresh SQLite file through getconORA.
Public Class OracleTests
    Inherits WithSettings
    Implements IDisposable

    ' The shared settings go back to the shipped values.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a new instance of the class for each test and calls Dispose after it, so a
        ' test that points Service at its own file or changes CurrUserID hands these values back
        ' before the next test starts.
        Reg.SetRegistryKey("Service", "oracle.s3db")
        Reg.SetRegistryKey("CurrUserID", "1")
    End Sub

    ' A stand-in database with customers KH01..KH03, named by the Service setting.
    Private Function Ora(Optional ByVal cExtra As String = "") As OracleConnection
        ' A new GUID per call gives every test its own database file, so rows written by one test
        ' never reach another; the "N" format writes the GUID as 32 hex digits with no dashes.
        Dim cFile As String = WorkDir & Guid.NewGuid.ToString("N") & ".s3db"
        ' The file is built before the Service setting names it, so the Getcon call below opens a
        ' ready database.
        TestSetup.NewDatabase(cFile, "oracle.sql")
        Reg.SetRegistryKey("Service", cFile)
        ' Getcon(0) opens whatever file Service now names; this one connection both creates the
        ' table and goes back to the test.
        Dim cn As OracleConnection = getconORA.Getcon(0)
        ' cExtra is pasted inside the column list, so it must begin with a comma: ", ok BOOLEAN"
        ' gives "... so INTEGER, ok BOOLEAN)".
        Oracle.ORAExecute(cn, "CREATE TABLE dmkh (ma_kh TEXT, ten_kh TEXT, so INTEGER" & cExtra & ")")
        ' Every test starts from these three rows, which is where the counts of 3 and the names
        ' An, Binh and Cuong in later asserts come from.
        Oracle.ORAExecute(cn, "INSERT INTO dmkh (ma_kh, ten_kh, so) VALUES ('KH01','An',1),('KH02','Binh',2),('KH03','Cuong',3)")
        Return cn
    End Function

    ''' <summary>
    ''' The ORDER BY makes view position follow the code, so dv(0) is KH01 and dv(1) is KH02 until a
    ''' test sorts or filters the view.
    ''' </summary>
    Private Function View(ByVal cn As OracleConnection) As DataView
        Dim ds As New DataSet
        ' Tables("dmkh") finds the table that ORARetrieve filled under the name given as its third
        ' argument.
        Return Oracle.ORARetrieve(cn, "SELECT * FROM dmkh ORDER BY ma_kh", "dmkh", ds).Tables("dmkh").DefaultView
    End Function

    <Fact>
    Public Sub RetrieveInsertUpdateDeleteExecute()
        Dim cn As OracleConnection = Ora()
        Dim dv As DataView = View(cn)
        ' NewRow gives the row every dmkh column, but it stays detached from the table; ORAInsert
        ' and ORAUpdate only read its values.
        Dim r As DataRow = dv.Table.NewRow
        r("ma_kh") = "KH04" : r("ten_kh") = "Dung" : r("so") = 4
        ' ORAInsert and ORAUpdate return the number of rows written, so 1 means exactly one row
        ' matched.
        Assert.Equal(1, Oracle.ORAInsert(cn, "dmkh", r))
        r("ten_kh") = "Dung 2"
        Assert.Equal(1, Oracle.ORAUpdate(cn, "dmkh", r, "ma_kh = 'KH04'"))
        Assert.Equal("Dung 2", Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH04'")("ten_kh"))
        ' An INTEGER column comes back as Long, so the expected value must be 4L; a plain 4 would
        ' not equal it.
        Assert.Equal(4L, Oracle.GetValue(cn, "dmkh", "so", "ma_kh = 'KH04'"))
        Assert.Equal(1, Oracle.ORADelete(cn, "dmkh", "ma_kh = 'KH04'"))
        ' GetRow gives Nothing, not an empty row, when the where clause matches nothing.
        Assert.Null(Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH04'"))
        ' A row without the table's first column writes only the columns it holds.
        Dim p As New DataTable : p.Columns.Add("ten_kh") : p.Columns.Add("so", GetType(Integer))
        ' Rows.Add returns the new DataRow, so it can be passed straight to ORAInsert.
        Assert.Equal(1, Oracle.ORAInsert(cn, "dmkh", p.Rows.Add("Em", 5)))
        ' The where clause finds the row just inserted by its number, and the update moves that
        ' number from 5 to 6, which is how the next assert finds it.
        Assert.Equal(1, Oracle.ORAUpdate(cn, "dmkh", p.Rows.Add("Em 2", 6), "so = 5"))
        Assert.Equal("Em 2", Oracle.GetValue(cn, "dmkh", "ten_kh", "so = 6"))
        ' Four rows match: KH01 to KH03 plus the row without a code, because KH04 was already
        ' deleted.
        Assert.Equal(4, Oracle.ORAExecute(cn, "UPDATE dmkh SET so = 0"))
        ' An empty where clause deletes every row, so the table is empty before the columns are
        ' added.
        Assert.Equal(4, Oracle.ORADelete(cn, "dmkh", ""))
        ' A quote in a name, a date's time of day, a null date and a blob.
        Oracle.ORAExecute(cn, "ALTER TABLE dmkh ADD ngay DATETIME")
        Oracle.ORAExecute(cn, "ALTER TABLE dmkh ADD anh BLOB")
        Dim q As New DataTable : q.Columns.Add("ma_kh") : q.Columns.Add("ten_kh") : q.Columns.Add("ngay", GetType(Date)) : q.Columns.Add("anh", GetType(Byte()))
        ' The name holds two quotes, the date has a time of day, and the blob holds the bytes 0
        ' and 255.
        Oracle.ORAInsert(cn, "dmkh", q.Rows.Add("KH05", "O'Brien's", #1/31/2024 10:11:12 AM#, New Byte() {0, 255}))
        Oracle.ORAInsert(cn, "dmkh", q.Rows.Add("KH06", "Ơ'", DBNull.Value, DBNull.Value))
        Dim r5 As DataRow = Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH05'"), r6 As DataRow = Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH06'")
        ' Joining three values into one string checks in a single assert that both quoted names
        ' came back unchanged and that the time of day was kept, not only the date.
        Assert.Equal("O'Brien's|01/31/2024 10:11:12|Ơ'", r5("ten_kh") & "|" & r5("ngay") & "|" & r6("ten_kh"))
        Assert.Equal(New Byte() {0, 255}, r5("anh"))
        ' Null date and blob values come back as DBNull, not as an empty date or an empty array.
        Assert.True(IsDBNull(r6("ngay")) And IsDBNull(r6("anh")))
    End Sub

    <Fact>
    Public Sub ConvertsValuesToLiterals()
        ' A string with no quote gets the same leading space that ConvertQMC2ORA gives a
        ' quote-free value.
        Assert.Equal(" 'AB'", Oracle.ConvertVS2ORAType("AB", ""))
        ' A null takes its literal from the type name: for a string it is an empty quoted literal,
        ' while for a date it is NULL.
        Assert.Equal("''", Oracle.ConvertVS2ORAType(DBNull.Value, "System.String"))
        ' de-DE writes 12,5, so getting "12.5" shows the number is formatted without the current
        ' culture.
        InCulture("de-DE", Sub() Assert.Equal("12.5", Oracle.ConvertVS2ORAType(12.5, "")))
        Assert.Equal("1", Oracle.ConvertVS2ORAType(True, ""))
        ' The time goes into TO_DATE in 24-hour form, so 10:11:12 AM is written as 10:11:12.
        Assert.Equal("TO_DATE('2024-01-31 10:11:12', 'YYYY-MM-DD HH24:MI:SS')", Oracle.ConvertVS2ORAType(#1/31/2024 10:11:12 AM#, ""))
        Assert.Equal("NULL", Oracle.ConvertVS2ORAType(DBNull.Value, "System.DateTime"))
        ' A value of a type with no case of its own becomes NULL.
        Assert.Equal("NULL", Oracle.ConvertVS2ORAType(New Object, ""))
    End Sub

    ' A quote in the value is taken out of the literal and joined back with || CHR(39) ||.
    <Fact>
    Public Sub QuoteInValueIsJoinedAsChr39()
        Assert.Equal(" 'OBrien'", Oracle.ConvertQMC2ORA("OBrien"))
        ' The two quotes split the text into O, Brien and s; the last piece keeps the leading
        ' space of the quote-free form, which is why two spaces follow the last ||.
        Assert.Equal("'O' || CHR(39) || 'Brien' || CHR(39) ||  's'", Oracle.ConvertQMC2ORA("O'Brien's"))
    End Sub

    <Fact>
    Public Sub IsValidCodeCases()
        Dim cn As OracleConnection = Ora()
        ' Exact kind: only an equal code is taken; on edit the record's own code is allowed.
        Assert.False(Oracle.isValidCode(cn, "KH01 ", "ma_kh", "dmkh", "New", False))
        ' No stored code equals KH0, so in this kind it is accepted even though KH01 starts with
        ' it.
        Assert.True(Oracle.isValidCode(cn, "KH0", "ma_kh", "dmkh", "New", False))
        Assert.True(Oracle.isValidCode(cn, "KH01", "ma_kh", "dmkh", "KH01", False))
        ' Editing KH01 into KH02 is refused because KH02 belongs to a different record.
        Assert.False(Oracle.isValidCode(cn, "KH02", "ma_kh", "dmkh", "KH01", False))
        ' Prefix kind: a code that starts or is started by a stored one is taken.
        Assert.False(Oracle.isValidCode(cn, "KH0", "ma_kh", "dmkh", "New", True))
        ' KH011 is refused because it starts with the stored KH01.
        Assert.False(Oracle.isValidCode(cn, "KH011", "ma_kh", "dmkh", "New", True))
        Assert.True(Oracle.isValidCode(cn, "KH1", "ma_kh", "dmkh", "New", True))
        Assert.True(Oracle.isValidCode(cn, "KH01", "ma_kh", "dmkh", "KH01", True))
        ' Even though the record's own code KH01 is allowed, KH0 is still a prefix of KH02 and
        ' KH03, so it is refused.
        Assert.False(Oracle.isValidCode(cn, "KH0", "ma_kh", "dmkh", "KH01", True))
    End Sub

    <Fact>
    Public Sub ViewHelpers()
        Dim dv As DataView = View(Ora())
        ' Sorting so DESC puts the row with so = 3, KH03, at position 0.
        Oracle.SetOrderTo("so DESC", dv)
        Assert.Equal("KH03", dv(0)("ma_kh"))
        ' The filter keeps the rows with so 1 and 2, and the sort still applies to them.
        Oracle.SetFilterTo("so < 3", dv)
        Assert.Equal(2, dv.Count)
        Dim r As DataRow = Oracle.AppendBlank(dv)
        ' The blank row is counted by the view while it is still Detached from the table, and the
        ' so < 3 filter does not hide it.
        Assert.Equal(DataRowState.Detached, r.RowState)
        Assert.Equal(3, dv.Count)
    End Sub

    <Fact>
    Public Sub RecIDMovesTheCounterOn()
        Dim cn As OracleConnection = Ora()
        ' A new database starts the counter at 1. The prefix is trimmed and upper-cased, so " pn "
        ' gives PN after a 10-digit zero-padded number.
        Assert.Equal("0000000001PN", RecIDORA.GetRecID(cn, " pn "))
        ' The second call gives 2, so each call stores the counter it hands out.
        Assert.Equal("0000000002PN", RecIDORA.GetRecID(cn, "PN"))
    End Sub

    ' The next dialog: its label's text is kept, and the button giving nAnswer (or none) closes it.
    Private cSaid As String
    ''' <summary>
    ''' cSaid is cleared first, so a dialog that never appears leaves Nothing instead of an older
    ''' test's text.
    ''' </summary>
    Private Sub Answer(Optional ByVal nAnswer As DialogResult = DialogResult.None)
        cSaid = Nothing
        TestSetup.OnNextForm(Sub(f)
                                 cSaid = f.Controls.OfType(Of Label).First.Text
                                 ' With no answer given the form is simply closed; otherwise the
                                 ' first button whose DialogResult equals nAnswer is clicked, as a
                                 ' user would click it.
                                 If nAnswer = DialogResult.None Then f.Close() Else f.Controls.OfType(Of Button).First(Function(b) b.DialogResult = nAnswer).PerformClick()
                             End Sub)
    End Sub

    <Fact>
    Public Sub GetconAlerts()
        ' Ora is called here only to point Service at a valid file; its connection is not used.
        Ora()
        Answer()
        Assert.Equal(ConnectionState.Open, getconORA.Getcon().State)
        Assert.Equal("Kết nối dữ liệu thành công.", cSaid)
        ' No test creates this file, so the connection below comes back Closed and the alert
        ' reports the failure.
        Reg.SetRegistryKey("Service", WorkDir & "none.s3db")
        Answer()
        Assert.Equal(ConnectionState.Closed, getconORA.Getcon(0).State)
        Assert.StartsWith("Kết nối dữ liệu không", cSaid)
    End Sub

    <Fact>
    Public Sub DirLibShowsAndChecksCodes()
        Dim cn As OracleConnection = Ora(), f As New Form, lbl As New Label, lbl2 As New Label
        Dim txt As New TextBox With {.Name = "txtma_kh", .Text = "KH01"}, txt2 As New TextBox With {.Name = "txtKhac"}
        Dim btn As New Button With {.Name = "cmdSave"}, other As New TextBox With {.Name = "txtOther"}
        f.Controls.AddRange(New Control() {txt, txt2, other, lbl, btn})
        ' Building the DirLib already fills the label from the code in the box, which is why lbl
        ' reads An before anything is typed.
        Dim d As New DirlibORA.DirLib(txt, lbl, getcon.GetSyscon(), cn, "dmkh", "ma_kh", "ten_kh", "DMKH", "1=1", False, btn)
        ' No stored row has so > 9, so every code typed in txt2 counts as unknown to this DirLib.
        Dim d2 As New DirlibORA.DirLib(txt2, lbl2, getcon.GetSyscon(), cn, "dmkh", "ma_kh", "ten_kh", "DMKH", "so > 9", False, btn)
        Assert.Equal("An", lbl.Text)
        Assert.True(DirlibORA.DirLib.isExists(cn, "KH02", "ma_kh", "dmkh"))
        Assert.False(DirlibORA.DirLib.isExists(cn, "KH09", "ma_kh", "dmkh"))
        ' The form is shown so that focus changes can raise the box's events.
        f.Show()
        Dim Check = Sub(t As TextBox, c As String)
                        ' The code is typed into a focused box, focus then moves to another box,
                        ' and DoEvents lets the leave handling run before the asserts.
                        t.Focus() : t.Text = c : other.Focus() : Application.DoEvents()
                    End Sub
        Check(txt, "KH02")
        Assert.Equal("KH02|Binh", txt.Text & "|" & lbl.Text)
        TestSetup.OnNextForm(Sub(g)
                                 ' An unknown code opens the lookup dialog; the handler selects
                                 ' grid row 2 and clicks the dialog's last button, which gives
                                 ' KH03 and Cuong.
                                 lookupORA.grdLookup.CurrentRowIndex = 2
                                 g.Controls.OfType(Of Button).Last.PerformClick()
                             End Sub)
        Check(txt, "X")
        Assert.Equal("KH03|Cuong", txt.Text & "|" & lbl.Text)
        ' The label is set to a mark first, so the assert can see that it was cleared.
        lbl2.Text = "?"
        ' KH01 exists but fails this DirLib's so > 9 condition, so both the box and its label end
        ' up empty.
        Check(txt2, "KH01")
        Assert.Equal("|", txt2.Text & "|" & lbl2.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub SetDatetimeStampsFromSysdate()
        ' The extra columns are the creation (0) and edit (2) stamps that SetDatetime fills.
        Dim cn As OracleConnection = Ora(", Datetime0 DATETIME, Datetime2 DATETIME, User_id0 INTEGER, User_id2 INTEGER")
        Dim dv As DataView = View(cn)
        Reg.SetRegistryKey("CurrUserID", "7")
        ' In New mode both stamp pairs are filled; in Edit mode only Datetime2 and User_id2 are
        ' filled, which is why the second row's Datetime0 and User_id0 stay DBNull.
        DirlibORA.DirLib.SetDatetime(cn, dv(0), "New")
        DirlibORA.DirLib.SetDatetime(cn, dv(1), "Edit")
        ' The time is checked against a two-minute window around Now, since the exact stored
        ' instant can't be predicted.
        Assert.InRange(CDate(dv(0)("Datetime0")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.Equal(dv(0)("Datetime0"), dv(0)("Datetime2"))
        ' The user stamps come from the CurrUserID setting, set to 7 just above.
        Assert.Equal("7 7", dv(0)("User_id0") & " " & dv(0)("User_id2"))
        Assert.True(IsDBNull(dv(1)("Datetime0")) And IsDBNull(dv(1)("User_id0")))
        Assert.Equal(7L, dv(1)("User_id2"))
    End Sub

    <Fact>
    Public Sub LookupMatchesOrOpensItsDialog()
        Dim cn As OracleConnection = Ora(", ok BOOLEAN"), sys As SQLiteConnection = getcon.GetSyscon()
        ' An existing code returns its row directly, with no dialog.
        Assert.Equal("Binh", lookupORA.Lookup(sys, cn, "DMKH", "KH02", "1=1", "1=1")("ten_kh"))
        Dim cSeen As String = ""
        TestSetup.OnNextForm(Sub(f)
                                 Dim ts As DataGridTableStyle = lookupORA.grdLookup.TableStyles(0)
                                 ' KH025 matches no code, so the dialog opens. The handler records
                                 ' its caption, the first two column headers and the grid's
                                 ' starting row index, which is 2.
                                 cSeen = f.Text & "|" & ts.GridColumnStyles(0).HeaderText & ts.GridColumnStyles(1).HeaderText & "|" & lookupORA.grdLookup.CurrentRowIndex
                                 lookupORA.cboLookup.SelectedIndex = 1
                                 lookupORA.cboOpr.SelectedIndex = 0
                                 lookupORA.txtValue.Text = "bi"
                                 ' Filtering column 1 with operator 0 and the value "bi" leaves
                                 ' one row, Binh, and that is the row the last button returns.
                                 lookupORA.cmdFilter.PerformClick()
                                 cSeen &= "|" & lookupORA.dv.Count
                                 f.Controls.OfType(Of Button).Last.PerformClick()
                             End Sub)
        Assert.Equal("Binh", lookupORA.Lookup(sys, cn, "DMKH", "KH025", "1=1", "1=1")("ten_kh"))
        Assert.Equal("Danh mục khách hàng|MãTên|2|1", cSeen)
        TestSetup.OnNextForm(Sub(f)
                                 ' Keys typed in the grid's cell, as after a click on it.
                                 Dim tb As TextBox = CType(lookupORA.grdLookup.TableStyles(0).GridColumnStyles(0), DataGridTextBoxColumn).TextBox
                                 ' xdotool focuses the grid cell's text box by its window handle
                                 ' and types KH03 with 30 ms between keys, waiting at most 9
                                 ' seconds for the tool to exit.
                                 Diagnostics.Process.Start("xdotool", "windowfocus --sync " & tb.Handle.ToInt64 & " type --delay 30 KH03").WaitForExit(9000)
                                 Application.DoEvents()
                                 ' The typed code moves the selection to KH03, so this click
                                 ' returns Cuong.
                                 f.Controls.OfType(Of Button).Last.PerformClick()
                             End Sub)
        Assert.Equal("Cuong", lookupORA.Lookup(sys, cn, "DMKH", "A", "1=1", "1=1")("ten_kh"))
        ' Closed without choosing, the dialog gives no row.
        TestSetup.OnNextForm(Sub(f) f.Close())
        ' Lookup returns Nothing when the dialog is closed without a choice.
        Assert.Null(lookupORA.Lookup(sys, cn, "DMKH", "A", "1=1", "1=1"))
        ' A check condition joined with ||, as Oracle writes it, narrows the list; a check-box
        ' column (~) filters by its name.
        Oracle.ORAExecute(cn, "UPDATE dmkh SET ok = (so <> 2)")
        TestSetup.OnNextForm(Sub(f)
                                 ' The two LIKE conditions match KH02Binh and KH03Cuong, so the
                                 ' dialog opens with 2 rows.
                                 cSeen = lookupORA.dv.Count & "|"
                                 lookupORA.cboLookup.SelectedIndex = 2
                                 lookupORA.cboOpr.SelectedIndex = 1
                                 ' Column 2 is the ~ok check box; filtering it with operator 1 and
                                 ' "false" leaves KH02, the only row of the two whose ok is false
                                 ' because its so is 2.
                                 lookupORA.txtValue.Text = "false"
                                 lookupORA.cmdFilter.PerformClick()
                                 cSeen &= lookupORA.dv.Count
                                 f.Controls.OfType(Of Button).Last.PerformClick()
                             End Sub)
        ' This overload takes the code, the key and table, both conditions, and comma lists of
        ' fields, captions, formats and widths whose positions line up; the ~ marks ok as a
        ' check-box column.
        Dim r As DataRow = lookupORA.Lookup(sys, cn, "A", "ma_kh", "dmkh", "ma_kh", "1=1", "ma_kh || ten_kh LIKE '%2B%' OR ma_kh || ten_kh LIKE '%3C%'",
                                            "ma_kh,ten_kh,~ok", "Mã,Tên,Có", "@,@,@", "80,200,30", "KH", 1, 1)
        Assert.Equal("2|1", cSeen)
        Assert.Equal("Binh", r("ten_kh"))
    End Sub

    ' A directory form: the code box is required; the name, number, date and check boxes are saved
    ' too, and a group combo with nothing chosen.
    Private Function DirForm(ByVal cCode As String, ByVal cName As String, Optional ByVal lOk As Boolean = False) As Form
        Dim f As New Form
        f.Controls.Add(New TextBox With {.Name = "txtma_kh", .Tag = "FCNB", .Text = cCode})
        f.Controls.Add(New TextBox With {.Name = "txtten_kh", .Tag = "FC", .Text = cName})
        ' The space in "1 234" is a group separator, so the value is saved as 1234.
        f.Controls.Add(New txtNumeric With {.Name = "txtso", .Tag = "FN", .Text = "1 234"})
        ' The date is written with midnight as its time, which is why the check reads 2024-01-31
        ' 00:00:00.
        f.Controls.Add(New txtDateORA With {.Name = "txtngay", .Tag = "FD", .Value = #1/31/2024#})
        ' The check box is saved as 1 when ticked and 0 otherwise.
        f.Controls.Add(New CheckBox With {.Name = "chkok", .Tag = "FL", .Checked = lOk})
        f.Controls.Add(New ComboBox With {.Name = "cbonhom", .Tag = "FC"})
        Return f
    End Function

    ' The saved row's name, number, date and check box.
    Private Function Saved(ByVal cn As OracleConnection, ByVal cCode As String) As Object
        ' The field argument is an expression joined with ||, so one call reads all four columns;
        ' the code is pasted inside quotes in the where clause.
        Return Oracle.GetValue(cn, "dmkh", "ten_kh || '|' || so || '|' || ngay || '|' || ok", "ma_kh = '" & cCode & "'")
    End Function

    <Fact>
    Public Sub SaveFormDirChecksThenInsertsUpdatesAndDeletes()
        Dim cn As OracleConnection = Ora(", ngay DATETIME, ok INTEGER, nhom TEXT"), dv As DataView = View(cn), sys As SQLiteConnection = getcon.GetSyscon()
        ' SaveFormDir and dirDelete are called on the class itself, so the table, key, mode, old
        ' code and view they work with come from the most recent constructor call; o only holds
        ' that instance.
        Dim o As Object = New saveformlistORA(sys, cn, "ma_kh", "dmkh", "New", "", dv, -1)
        Answer()
        Dim f As Form = DirForm("KH0", "X")
        ' KH0 is refused even though no stored code equals it, just as in the prefix kind of
        ' isValidCode.
        saveformlistORA.SaveFormDir(f, "KH0")
        Assert.Equal("Mã đã có!", cSaid)
        ' A refused save leaves the form open, while a saved one disposes it.
        Assert.False(f.IsDisposed)
        f = DirForm("KH04", "Dung", True)
        saveformlistORA.SaveFormDir(f, "KH04")
        Assert.True(f.IsDisposed)
        Assert.Equal("Dung|1234|2024-01-31 00:00:00|1", Saved(cn, "KH04"))
        ' Edit mode holds KH01 as the old code and 0 as its position in the view, which is how the
        ' view row gets the new name too.
        o = New saveformlistORA(sys, cn, "ma_kh", "dmkh", "Edit", "KH01", dv, 0)
        saveformlistORA.SaveFormDir(DirForm("KH01", "An 2"), "KH01")
        Assert.Equal("An 2|1234|2024-01-31 00:00:00|0", Saved(cn, "KH01"))
        Assert.Equal("An 2", dv(0)("ten_kh"))
        ' The Yes answer confirms the delete. That removes KH01 from both the table and the view,
        ' leaving 3 of the 4 rows.
        Answer(DialogResult.Yes)
        saveformlistORA.dirDelete()
        Assert.Equal("Có chắc xóa không?", cSaid)
        Assert.Null(Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH01'"))
        Assert.Equal(3, dv.Count)
    End Sub

    <Fact>
    Public Sub SaveFormVoucherInsertsAndUpdates()
        Dim cn As OracleConnection = Ora(", ngay DATETIME, ok INTEGER, nhom TEXT"), dv As DataView = View(cn), sys As SQLiteConnection = getcon.GetSyscon()
        Dim o As New saveformVCORA(sys, cn, "ma_kh", "dmkh", "New", "", dv, -1)
        Answer()
        ' The voucher form gives its own alert for a code that is already taken.
        saveformVCORA.SaveFormVoucher(DirForm("KH02", "X"), "KH02")
        Assert.Equal("Số chứng từ đã có!", cSaid)
        ' The row is stored under the second argument, PN05, not under the text PN in the code
        ' box.
        saveformVCORA.SaveFormVoucher(DirForm("PN", "Em", True), "PN05")
        Assert.Equal("Em|1234|2024-01-31 00:00:00|1", Saved(cn, "PN05"))
        o = New saveformVCORA(sys, cn, "ma_kh", "dmkh", "Edit", "KH01", dv, 0)
        saveformVCORA.SaveFormVoucher(DirForm("KH01", "An 3"), "KH01")
        Assert.Equal("An 3|1234|2024-01-31 00:00:00|0", Saved(cn, "KH01"))
    End Sub

    ' A required field left blank (or holding the empty date mask) stops the save with an alert.
    <Fact>
    Public Sub RequiredBlankFieldStopsTheSave()
        Dim cn As OracleConnection = Ora(), dv As DataView = View(cn), sys As SQLiteConnection = getcon.GetSyscon()
        Dim o As Object = New saveformlistORA(sys, cn, "ma_kh", "dmkh", "New", "", dv, -1)
        ' Both classes are set up in New mode before the loop, since each Save method uses its own
        ' class's state.
        o = New saveformVCORA(sys, cn, "ma_kh", "dmkh", "New", "", dv, -1)
        ' A space and the empty date mask are both treated as blank.
        For Each c As String In New String() {" ", fox.GetEmptyDate}
            Answer()
            saveformlistORA.SaveFormDir(DirForm(c, "X"), "KH09")
            Assert.Equal("Không được để trống!", cSaid)
            Answer()
            saveformVCORA.SaveFormVoucher(DirForm(c, "X"), "KH09")
            Assert.Equal("Không được để trống!", cSaid)
        Next
        ' Nothing was written by either class: the view still has 3 rows and KH09 is absent.
        Assert.Equal(3, dv.Count)
        Assert.Null(Oracle.GetRow(cn, "dmkh", "ma_kh = 'KH09'"))
    End Sub
End Class
