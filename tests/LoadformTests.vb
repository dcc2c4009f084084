''' <summary>
''' Checks how Dirlib.LoadformDir.b fills a form's controls from a DataRow and how a txtNumeric box
''' handles typed keys. Each control is named as a prefix plus a row column (txtma_kh for ma_kh),
''' with its kind in Tag; b also gets the options collection and a grid whose columns supply number
''' formats. ShowSteps runs b and the Enter presses in order on the shown form, so focus moves are
''' recorded after loading.
''' </summary>
Public Class LoadformTests
    Inherits WithSettings

    <Fact>
    Public Sub FillsEachKindOfControlFromRow()
        Dim dt As New DataTable
        For Each c In {"ma_kh", "active", "vip", "ngay", "so_luong", "tien", "nhom", "loai"}
            ' Columns added without a type hold strings, so every value reaches b as text and b
            ' must convert it.
            dt.Columns.Add(c)
        Next
        Dim row = dt.Rows.Add("KH01", 1, 0, #3/15/2024#, 1234.5, 1500000, "B", "Z")
        Dim grid As New DataGridView
        ' Grid columns named like row columns supply display formats: "#,##0.00" turns 1234.5 into
        ' "1,234.50".
        grid.Columns.Add("so_luong", "") : grid.Columns.Add("tien", "")
        grid.Columns("so_luong").DefaultCellStyle.Format = "#,##0.00"
        Dim opts As New Collection
        ' Filled from the system connection; tien's Format "m_ip_tien" is expected to come out as
        ' "###########0".
        sys.InitOptions(getcon.GetSyscon(), opts)
        Dim items As New DataTable : items.Columns.Add("v") : items.Rows.Add("A") : items.Rows.Add("B")
        Using f As New Form
            Dim txt As New TextBox With {.Name = "txtma_kh", .Tag = "FC"}
            Dim chk As New CheckBox With {.Name = "chkactive", .Tag = "FL"}
            Dim opt As New RadioButton With {.Name = "optvip", .Tag = "FL", .Checked = True}
            Dim dat As New txtDate With {.Name = "txtngay", .Tag = "FD"}
            Dim sl As New txtNumeric With {.Name = "txtso_luong", .Tag = "FN"}
            Dim tien As New txtNumeric With {.Name = "txttien", .Tag = "FN", .Format = "m_ip_tien"}
            Dim cbo As New ComboBox With {.Name = "cbonhom", .Tag = "FC"}
            ' cboloai gets "Z", which is not among items A and B, so the test expects A selected
            ' and a LightSalmon back colour.
            Dim cbo2 As New ComboBox With {.Name = "cboloai", .Tag = "FC"}
            f.Controls.AddRange({txt, chk, opt, dat, sl, tien, cbo, cbo2})
            For Each c In {cbo, cbo2}
                ' Each combo gets its own copy, because two controls bound to one data source
                ' share a position and would move together.
                c.DisplayMember = "v" : c.ValueMember = "v" : c.DataSource = items.Copy()
            Next
            Dim cMoves As String = ""
            ' Enter on txtma_kh must move to chkactive and Enter on txtngay to txtso_luong; cMoves
            ' records the active control after each.
            ShowSteps(f, Sub() Call New Dirlib.LoadformDir().b(f, opts, grid, row),
                                 Sub() txt.Focus(), Sub() XdoOn(f, "key Return"), Sub() cMoves &= f.ActiveControl.Name,
                                 Sub() dat.Focus(), Sub() XdoOn(f, "key Return"), Sub() cMoves &= " " & f.ActiveControl.Name)
            Assert.Equal("KH01", txt.Text)
            ' active "1" checks the box, while vip "0" clears the radio button even though it
            ' started checked.
            Assert.True(chk.Checked) : Assert.False(opt.Checked)
            Assert.Equal(#3/15/2024#, dat.Value)
            Assert.Equal("1,234.50", sl.Text) : Assert.Equal(8, sl.MaxLength)
            Assert.Equal("###########0", tien.Format) : Assert.Equal("1500000", tien.Text)
            Assert.Equal("B", cbo.SelectedValue) : Assert.NotEqual(Drawing.Color.LightSalmon, cbo.BackColor)
            Assert.Equal("A", cbo2.SelectedValue) : Assert.Equal(Drawing.Color.LightSalmon, cbo2.BackColor)
            Assert.Equal("chkactive txtso_luong", cMoves)
        End Using
    End Sub

    <Fact>
    Public Sub TypingIntoNumberBox()
        Using f As New Form, n As New txtNumeric With {.Format = "###,###,##0.00", .MaxLength = 14}
            f.Controls.Add(n)
            ' Value 0 is shown through the format as "0.00".
            n.Value = 0
            Assert.Equal("0.00", n.Text)
            ' Entered with all selected: a digit replaces it, "." jumps past the point, "-" signs it.
            ShowSteps(f, Sub() n.Focus(), Sub() n.SelectAll(), Sub() XdoOn(f, "key 1 2 period 5 minus"))
            ' Traced: 1 gives 1.00, 2 gives 12.00, the point moves past the decimal point, 5 gives
            ' 12.50 and minus gives -12.50.
            Assert.Equal("-12.50", n.Text)
            Assert.Equal(-12.5, n.Value)
        End Using
    End Sub
End Class
