' Each export leaves its workbook open in the Excel stand-in; the tests read the last one back.
Public Class ExportTests
    Inherits WithSettings
    ''' <summary>
    ''' Shared by the constructor's seed rows and every export in these tests, so the reports they
    ''' name must be on this connection.
    ''' </summary>
    Private ReadOnly sysConn As SQLiteConnection = getcon.GetSyscon()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so these Reports and dir rows are written again
    ''' before every test.
    ''' </summary>
    Public Sub New()
        ' Ten values bound to p0 to p9: form, report, fields, headers and title, then the
        ' second-language fields, headers and title, then formats and widths.
        Exec(sysConn, "INSERT OR REPLACE INTO Reports VALUES (:p0, :p1, :p2, :p3, :p4, :p5, :p6, :p7, :p8, :p9)",
             "frmBan", "R1", "ma_kh,ngay,gia", "Mã,Ngày,Giá", "Bán hàng", "gia", "Price", "Sales", "@,@,#.##", "8,8,8")
        ' R2 and GS reuse p0 and p1 for both languages; their formats name option patterns in
        ' mixed case, which PlaceholdersTakeOptionPatterns relies on.
        Exec(sysConn, "INSERT OR REPLACE INTO Reports VALUES ('frmBan', 'R2', :p0, :p1, 't', :p0, :p1, 't', :p2, :p3)", "gia,sl", "G,S", "M_IP_GIA,m_ip_sl", "8,8")
        Exec(sysConn, "INSERT OR REPLACE INTO dir VALUES ('GS', :p0, :p1, 't', :p0, :p1, 't', :p2, :p3)", "gia,sl", "G,S", "M_IP_GIA,m_ip_sl", "8,8")
    End Sub

    ''' <summary>
    ''' Values bind by position as p0, p1 and so on, matching the :pN markers in cSQL; with no
    ''' values the statement simply runs.
    ''' </summary>
    Private Sub Exec(ByVal oConn As SQLiteConnection, ByVal cSQL As String, ParamArray aValues() As Object)
        Using cmd As New SQLiteCommand(cSQL, oConn)
            For i As Integer = 0 To aValues.Length - 1
                cmd.Parameters.AddWithValue("p" & i, aValues(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Built in memory, not read from a database; the text code 00123 checks that leading zeros
    ''' survive under the @ format.
    ''' </summary>
    Private Function Sales() As DataView
        Dim t As New DataTable
        t.Columns.Add("ma_kh") : t.Columns.Add("ngay", GetType(Date)) : t.Columns.Add("gia", GetType(Double)) : t.Columns.Add("sl", GetType(Double))
        t.Rows.Add("00123", #3/5/2024#, 1234.5, 2) : t.Rows.Add("KH02", #12/31/2024#, 10, 0.5)
        Return t.DefaultView
    End Function

    Private Function Customers() As DataView
        Dim ds As New DataSet
        sqlite.SQLRetrieve(getcon.GetConn(), "SELECT * FROM dmkh ORDER BY ma_kh", "dmkh", ds)
        Return ds.Tables("dmkh").DefaultView
    End Function

    Private Function Sheet() As Excel.Worksheet
        ' Worksheets is 1-based, so this is the first sheet of the most recently opened workbook.
        Return Excel.Workbooks.Opened(Excel.Workbooks.Opened.Count - 1).Worksheets(1)
    End Function

    ' Row n of the last sheet, columns A to D, as "value format|".
    Private Function Row(ByVal n As Integer) As String
        Dim cRow As String = ""
        For Each c As Char In "ABCD"
            Dim oCell As Excel.Range = Sheet().Range(c & n)
            ' Value2 is converted with the invariant culture, so 1234.5 prints with a dot; an
            ' empty cell gives " |".
            cRow &= Convert.ToString(oCell.Value2, Globalization.CultureInfo.InvariantCulture) & " " & Convert.ToString(oCell.NumberFormat) & "|"
        Next
        Return cRow
    End Function

    ' Title in A2 merged over A2:E2, headers on row 4, rows from row 5, the columns autofitted, the book left unsaved.
    Private Sub CheckSheet(ByVal cTitle As String, ByVal cHeaders As String, ByVal cFit As String, ParamArray aRows() As String)
        Assert.Equal(cTitle, Sheet().Range("A2").Value2)
        Assert.Equal(True, Sheet().Range("A2:E2").MergeCells)
        Assert.True(Sheet().Range(cFit).AutoFitted)
        Assert.False(Excel.Workbooks.Opened(Excel.Workbooks.Opened.Count - 1).Saved)
        Assert.Equal(cHeaders, Row(4))
        For i As Integer = 0 To aRows.Length - 1
            Assert.Equal(aRows(i), Row(5 + i))
        Next
        ' The row after the last expected one must be wholly empty, proving the export wrote no
        ' extra rows.
        Assert.Equal(" | | | |", Row(5 + aRows.Length))
    End Sub

    Private Sub CheckSales()
        ' The title comes out upper-cased, and the Date column ngay gets dd/MM/yyyy although R1's
        ' format for it is @; three columns autofit as A:D.
        CheckSheet("BÁN HÀNG", "Mã |Ngày |Giá | |", "A:D", "00123 @|03/05/2024 00:00:00 dd/MM/yyyy|1234.5 #.##| |", "KH02 @|12/31/2024 00:00:00 dd/MM/yyyy|10 #.##| |")
    End Sub

    Private Sub CheckCustomers()
        CheckSheet("DANH MỤC KHÁCH HÀNG", "Mã |Tên | | |", "A:C", "KH01 @|Công ty An Phát @| | |", "KH02 @|Công ty Bình Minh @| | |")
    End Sub

    Private Sub CheckStock()
        ' Two exported columns, so the autofit check covers A:C; sl's 2 and 0.5 are kept as
        ' numbers with the #0.0 format.
        CheckSheet("TỒN KHO", "Mã |SL | | |", "A:C", "00123 @|2 #0.0| | |", "KH02 @|0.5 #0.0| | |")
    End Sub

    <Fact>
    Public Sub ExportReport()
        ' Held as Object so the same late-bound calls run against both exporters.
        For Each e As Object In {New Export, New ExportORA}
            e.InitOptions(sysConn)
            e.Export(sysConn, Sales(), "frmBan", "R1")
            CheckSales()
        Next
    End Sub

    <Fact>
    Public Sub DirExport()
        For Each e As Object In {New Export, New ExportORA}
            e.InitOptions(sysConn)
            e.DirExport(sysConn, Customers(), "DMKH")
            CheckCustomers()
        Next
    End Sub

    <Fact>
    Public Sub ExportFields()
        For Each e As Object In {New Export, New ExportORA}
            ' This overload takes fields, headers, title, formats and widths directly and is
            ' called without InitOptions.
            e.Export(Sales(), "ma_kh,~sl", "Mã,SL", "Tồn kho", "@,#0.0", "8,8")
            CheckStock()
        Next
    End Sub

    ' m_ip_gia, m_ip_tien and m_ip_sl in Formats, in any case, become the options' patterns with 0 turned into #.
    <Fact>
    Public Sub PlaceholdersTakeOptionPatterns()
        Using oConn As New SQLiteConnection("Data Source=:memory:")
            oConn.Open()
            Exec(oConn, "CREATE TABLE options (Name TEXT, Val TEXT, Type TEXT)")
            ' Options come from this in-memory table: "0.00" becomes "#.##" and "#0.000" becomes
            ' "##.###" once each 0 is turned into #.
            Exec(oConn, "INSERT INTO options VALUES ('m_ip_gia', :p0, 'C'), ('m_ip_tien', :p1, 'C'), ('m_ip_sl', :p2, 'C')", "0.00", "0", "#0.000")
            For Each e As Object In {New Export, New ExportORA}
                e.InitOptions(oConn)
                ' Reports and dir rows are still read from sysConn; only the option patterns come
                ' from oConn.
                e.Export(sysConn, Sales(), "frmBan", "R2")
                Assert.Equal("1234.5 #.##|2 ##.###| | |", Row(5))
                e.DirExport(sysConn, Sales(), "GS")
                Assert.Equal("1234.5 #.##|2 ##.###| | |", Row(5))
            Next
        End Using
    End Sub

    ' Language other than V takes Fields2, Headers2 and Title2.
    <Fact>
    Public Sub LanguageNotVTakesSecondColumns()
        ' Restored to V in Finally so later tests keep the default language.
        Reg.SetRegistryKey("Language", "E")
        Try
            For Each e As Object In {New Export, New ExportORA}
                e.InitOptions(sysConn)
                e.Export(sysConn, Sales(), "frmBan", "R1")
                Assert.Equal("SALES", Sheet().Range("A2").Value2)
                Assert.Equal("Price | | | |", Row(4))
                ' R1's second-language fields hold only gia, and formats are matched by position,
                ' so gia takes the first format @.
                Assert.Equal("1234.5 @| | | |", Row(5))
                e.DirExport(sysConn, Customers(), "DMKH")
                Assert.Equal("CUSTOMERS", Sheet().Range("A2").Value2)
                Assert.Equal("Code |Name | | |", Row(4))
            Next
        Finally
            Reg.SetRegistryKey("Language", "V")
        End Try
    End Sub

    ' A field that is not in the view stops the fill there; the columns before it stay and the sheet still autofits.
    <Fact>
    Public Sub MissingFieldStopsFill()
        For Each e As Object In {New Export, New ExportORA}
            ' zz is not a column of Sales, so only column A is filled and gia never reaches the
            ' sheet.
            e.Export(Sales(), "ma_kh,zz,gia", "A,B,C", "t", "@,@,#.#", "8,8,8")
            Assert.Equal("00123 @| | | |", Row(5))
            Assert.True(Sheet().Range("A:D").AutoFitted)
        Next
    End Sub
End Class
