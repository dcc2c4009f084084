' Writes a DataView to a new, visible Excel worksheet. The two SQLite-driven entry points read a
' layout row, from Reports by form and report id or from dir by code. They expand option
' placeholders in its formats and pick the Fields/Headers/Title columns when the registry Language
' is "V", otherwise the "2" columns. They then pass everything to the six-argument Export, which
' writes the title, the header row and the cells. InitOptions has to run first, because oOptions
' supplies the placeholder values.
Imports System.Data.SQLite

Public Class Export
    ''' <summary>
    ''' Sheet layout: headers go on row 4, data starts on row 5, and columns start at A.
    ''' </summary>
    Private Shared iHeaderRow As Integer = 4
    Private Shared iFirstRow As Integer = 5
    Private Shared cFirstCol As Char = "A"c
    Private Shared iFirstCol As Integer = 1
    ''' <summary>
    ''' Filled by InitOptions and read by option name when formats are expanded.
    ''' </summary>
    Public oOptions As Collection = New Collection


    Public Sub InitOptions(ByVal appConn As SQLiteConnection)
        sys.InitOptions(appConn, oOptions)
    End Sub
    Public Sub Export(ByVal toConn As SQLiteConnection, ByVal dv As DataView, ByVal cForm As String, ByVal cCode As String)
        Dim oDRow As DataRow
        Dim cFields, cHeaders, cTitle, cSQLWhere, cTmpFormat, cTmpFld, cFormat, cWidth As String
        Dim iWord, iWords As Integer

        ' Both values are trimmed and have their quotes doubled before they are matched against
        ' form and rep_id.
        cSQLWhere = "form = '" + Replace(Trim(cForm), "'", "''") + "' AND rep_id = '" + Replace(Trim(cCode), "'", "''") + "'"
        oDRow = sqlite.GetRow(toConn, "Reports", cSQLWhere)
        cFormat = Convert.ToString(oDRow("Formats")).ToLower
        ' Each of these names found in the lower-cased format list is replaced by that option's
        ' value with every 0 turned into #. An option of "0.00" becomes "#.##", which the writer
        ' later applies as a number format.
        cTmpFormat = "m_ip_gia, m_ip_tien, m_ip_sl"
        iWords = Convert.ToInt32(fox.GetWordCount(cTmpFormat, ","))
        For iWord = 1 To iWords
            cTmpFld = Trim(fox.GetWordNum(cTmpFormat, iWord, ","))
            cFormat = Replace(cFormat, cTmpFld, Replace(Convert.ToString(oOptions(cTmpFld)), "0", "#"))
        Next
        ' Only "V" selects the first set of columns, and any other value selects the "2" set.
        If Convert.ToString(Reg.GetRegistryKey("Language")) = "V" Then
            cFields = Convert.ToString(oDRow("Fields"))
            cHeaders = Convert.ToString(oDRow("Headers"))
            cTitle = Convert.ToString(oDRow("Title"))
        Else
            cFields = Convert.ToString(oDRow("Fields2"))
            cHeaders = Convert.ToString(oDRow("Headers2"))
            cTitle = Convert.ToString(oDRow("Title2"))
        End If

        cWidth = Convert.ToString(oDRow("Widths"))
        oDRow = Nothing

        Export(dv, cFields, cHeaders, cTitle, cFormat, cWidth)
    End Sub
    ''' <summary>
    ''' Same steps as Export, but the layout row comes from dir, matched on code.
    ''' </summary>
    Public Sub DirExport(ByVal toConn As SQLiteConnection, ByVal dv As DataView, ByVal cCode As String)
        Dim oDRow As DataRow
        Dim cFields, cHeaders, cTitle, cSQLWhere, cTmpFormat, cTmpFld, cFormat, cWidth As String
        Dim iWord, iWords As Integer

        cSQLWhere = "code = '" + Replace(Trim(cCode), "'", "''") + "'"
        oDRow = sqlite.GetRow(toConn, "dir", cSQLWhere)
        cFormat = Convert.ToString(oDRow("Formats")).ToLower
        cTmpFormat = "m_ip_gia, m_ip_tien, m_ip_sl"
        iWords = Convert.ToInt32(fox.GetWordCount(cTmpFormat, ","))
        For iWord = 1 To iWords
            cTmpFld = Trim(fox.GetWordNum(cTmpFormat, iWord, ","))
            cFormat = Replace(cFormat, cTmpFld, Replace(Convert.ToString(oOptions(cTmpFld)), "0", "#"))
        Next
        If Convert.ToString(Reg.GetRegistryKey("Language")) = "V" Then
            cFields = Convert.ToString(oDRow("Fields"))
            cHeaders = Convert.ToString(oDRow("Headers"))
            cTitle = Convert.ToString(oDRow("Title"))
        Else
            cFields = Convert.ToString(oDRow("Fields2"))
            cHeaders = Convert.ToString(oDRow("Headers2"))
            cTitle = Convert.ToString(oDRow("Title2"))
        End If

        cWidth = Convert.ToString(oDRow("Widths"))
        oDRow = Nothing

        Export(dv, cFields, cHeaders, cTitle, cFormat, cWidth)
    End Sub
    ''' <summary>
    ''' All lists are comma-separated and matched by position: the nth field uses the nth header,
    ''' width and format, and cFields sets the column count.
    ''' </summary>
    Public Sub Export(ByVal dv As DataView, ByVal cFields As String, ByVal cHeaders As String, ByVal cTitle As String, ByVal cFormat As String, ByVal cWidth As String)
        Dim oExcel As Excel.Application = New Excel.Application

        If oExcel Is Nothing Then
            msg.Alert("ERROR: EXCEL couldn't be started!", typeMSG.Critical)
            System.Environment.ExitCode = 0
            Exit Sub
        End If
        oExcel.Visible = True
        Dim book As Excel.Workbook
        Dim sheet As Excel.Worksheet
        Dim oRng As Object
        Dim oColumns As Object
        Dim iTmp As Short
        Dim iRows As Integer

        book = oExcel.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
        sheet = book.Worksheets(1)
        If sheet Is Nothing Then msg.Alert("ERROR: worksheet == null", typeMSG.Critical)
        Dim maxColumns As Short
        Dim maxRows As Integer
        sheet.Cells.Font.Name = "Times New Roman"
        sheet.Cells.Font.Size = 11
        ' The title is merged across A2:E2, upper-cased, and set in bold at size 16.
        sheet.Range("A2:E2").Select()
        sheet.Range("A2:E2").MergeCells = True
        sheet.Range("A2:E2").Merge()
        oRng = sheet.Range("A2")
        oRng.Value2 = UCase(cTitle).Trim
        oRng.Font.Size = 16
        oRng.Font.Bold = True

        Dim cTmpHeader As String
        Dim oCell As Object
        Dim iWidth As Int16
        ' ***************** FIELD HEADERS
        maxColumns = Convert.ToInt16(fox.GetWordCount(cFields, ","))
        For iTmp = 1 To maxColumns
            cTmpHeader = Trim(fox.GetWordNum(cHeaders, iTmp, ","))
            iWidth = Convert.ToInt16(fox.GetWordNum(cWidth, iTmp, ","))
            ' The column letter is derived from the character code: "A" with iTmp 3 gives "C", so
            ' the third header goes to C4.
            oCell = sheet.Range(Convert.ToChar(Convert.ToInt16(cFirstCol) + iTmp - 1) & System.Convert.ToString(iHeaderRow))
            oCell.Value2 = cTmpHeader
            oCell.Font.Bold = True
            oCell.Font.Color = RGB(0, 0, 0)
            oCell.Interior.Color = RGB(70, 255, 163)
        Next
        ' *******************
        Dim cTmpFld, cFmt As String
        Dim dt As DataTable
        Dim oRow As DataRowView

        dt = dv.Table
        iTmp = 1
        maxRows = dv.Count
        Try
            ' Cells are filled column by column, then row by row. View row i goes to sheet row
            ' iFirstRow + i - 1, so the first record lands on row 5.
            Do While iTmp <= maxColumns
                cTmpFld = Trim(fox.GetWordNum(cFields, iTmp, ","))
                cFmt = Trim(fox.GetWordNum(cFormat, iTmp, ","))
                ' A "~" is stripped from the field name before the column is read, so "~amount"
                ' reads column amount.
                If InStr(cTmpFld, "~") > 0 Then
                    cTmpFld = Replace(cTmpFld, "~", "")
                End If
                For iRows = 1 To maxRows
                    oRow = dv.Item(iRows - 1)
                    oCell = sheet.Range(Convert.ToChar(Convert.ToInt16(cFirstCol) + iTmp - 1) & System.Convert.ToString(iFirstRow + iRows - 1))
                    ' DateTime columns are shown as dd/MM/yyyy. A format containing # is applied
                    ' as given, and anything else is set to text, before the value, so that Excel
                    ' keeps a text such as 00123 as it is.
                    If dt.Columns(cTmpFld).DataType Is System.Type.GetType("System.DateTime") Then
                        oCell.NumberFormat = "dd/MM/yyyy"
                    ElseIf InStr(cFmt, "#") > 0 Then
                        oCell.NumberFormat = cFmt
                    Else
                        oCell.NumberFormat = "@"
                    End If
                    oCell.Value2 = oRow.Item(cTmpFld)
                Next
                iTmp += 1
            Loop
        Catch
        End Try
        oColumns = sheet.Columns(cFirstCol & ":" & Convert.ToChar(Convert.ToInt16(cFirstCol) + maxColumns))
        oColumns.autoFit()
        Try
            ' Marking the book unsaved makes Excel ask before closing; only the reference is
            ' dropped, so Excel stays open for the user.
            book.Saved = False
            oExcel = Nothing
        Catch com As System.Runtime.InteropServices.COMException
            Console.WriteLine("User closed Excel manually, so we don't have to do that")
        End Try
    End Sub
End Class
