' Exports a DataView to a new, visible Excel workbook through COM automation. The column layout
' comes from a report definition row stored in SQLite. The two lookup methods, Export by form and
' report id and DirExport by code, read that row. They swap option placeholders in its format list
' for values held in oOptions and choose the field, header and title lists by the registry
' Language value. They then call the six-argument Export, which writes the title, the header row
' and the data cells. InitOptions has to run before either lookup, because the placeholder swap
' reads oOptions by key.
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class ExportORA
    '===========export excel==============
    Public oOptions As New Collection
    ''' <summary>
    ''' Sheet layout: the title sits merged on row 2, the column headers on row 4 and the data from
    ''' row 5, with columns counted from cFirstCol.
    ''' </summary>
    Private Shared iHeaderRow As Integer = 4
    Private Shared iFirstRow As Integer = 5
    Private Shared cFirstCol As Char = "A"
    Private Shared iFirstCol As Integer = 1

    ''' <summary>
    ''' Hands oOptions to sysORA.InitOptions together with appConn, and the placeholder swap in
    ''' Export and DirExport later reads its m_ip_* keys.
    ''' </summary>
    Public Sub InitOptions(ByVal appConn As SQLiteConnection)
        sysORA.InitOptions(appConn, Me.oOptions)

    End Sub

    Public Sub Export(ByVal toConn As SQLiteConnection, ByVal dv As DataView, ByVal cForm As String, _
                ByVal cCode As String)
        Dim oRow As DataRow
        Dim cFields As String
        Dim cHeaders As String
        Dim cTitle As String
        Dim cFormat As String
        Dim cWidth As String

        ' Doubling each apostrophe keeps a value such as a'b inside the SQL literal as 'a''b'.
        Dim cWhere As String = "form = '" + Replace(Trim(cForm), "'", "''") + "' AND rep_id = '" + Replace(Trim(cCode), "'", "''") + "'"
        oRow = sqlite.GetRow(toConn, "Reports", cWhere)

        'Thay the bien cau hinh vao format
        cFormat = Convert.ToString(oRow("Formats")).ToLower

        Dim cOption As String = "m_ip_gia, m_ip_tien, m_ip_sl"
        Dim i As Integer
        Dim tempOption As String

        ' Each placeholder name is replaced by its option value with every 0 turned into #, so an
        ' option "#,##0.00" is inserted as "#,###.##". The '#' this adds later makes those columns
        ' take a number format instead of text.
        For i = 1 To Convert.ToInt32(foxORA.GetWordCount(cOption, ","c))
            tempOption = Trim(foxORA.GetWordNum(cOption, i, ","c))
            cFormat = Replace(cFormat, tempOption, Replace(Convert.ToString(Me.oOptions(tempOption)), "0", "#"))
        Next

        ' The language "V" selects Fields, Headers and Title, and any other value selects the
        ' columns ending in 2. Widths is shared by both.
        If Convert.ToString(Reg.GetRegistryKey("Language")) = "V" Then
            cFields = Convert.ToString(oRow("Fields"))
            cHeaders = Convert.ToString(oRow("Headers"))
            cTitle = Convert.ToString(oRow("Title"))
        Else
            cFields = Convert.ToString(oRow("Fields2"))
            cHeaders = Convert.ToString(oRow("Headers2"))
            cTitle = Convert.ToString(oRow("Title2"))
        End If
        cWidth = Convert.ToString(oRow("Widths"))

        oRow = Nothing

        Export(dv, cFields, cHeaders, cTitle, cFormat, cWidth)
    End Sub

    ''' <summary>
    ''' Works the same way as the lookup Export, but reads its definition from table dir, keyed by
    ''' code alone.
    ''' </summary>
    Public Sub DirExport(ByVal toConn As SQLiteConnection, ByVal dv As DataView, _
                    ByVal cCode As String)


        Dim oRow As DataRow
        Dim cFields As String
        Dim cHeaders As String
        Dim cTitle As String
        Dim cFormat As String
        Dim cWidth As String

        Dim cWhere As String = "code = '" + Replace(Trim(cCode), "'", "''") + "'"
        oRow = sqlite.GetRow(toConn, "dir", cWhere)

        'thay the bien cau hinh vao format
        cFormat = Convert.ToString(oRow("Formats")).ToLower

        Dim cOption As String = "m_ip_gia, m_ip_tien, m_ip_sl"
        Dim i As Integer
        Dim tempOption As String

        For i = 1 To Convert.ToInt32(foxORA.GetWordCount(cOption, ","c))
            tempOption = Trim(foxORA.GetWordNum(cOption, i, ","c))
            cFormat = Replace(cFormat, tempOption, Replace(Convert.ToString(Me.oOptions(tempOption)), "0", "#"))
        Next

        If Convert.ToString(Reg.GetRegistryKey("Language")) = "V" Then
            cFields = Convert.ToString(oRow("Fields"))
            cHeaders = Convert.ToString(oRow("Headers"))
            cTitle = Convert.ToString(oRow("Title"))
        Else
            cFields = Convert.ToString(oRow("Fields2"))
            cHeaders = Convert.ToString(oRow("Headers2"))
            cTitle = Convert.ToString(oRow("Title2"))
        End If
        cWidth = Convert.ToString(oRow("Widths"))

        oRow = Nothing

        Export(dv, cFields, cHeaders, cTitle, cFormat, cWidth)
    End Sub


    ''' <summary>
    ''' The comma lists are matched by position, so the nth field, header, format and width all
    ''' describe sheet column n. The number of columns is the word count of cFields.
    ''' </summary>
    Public Sub Export(ByVal dv As DataView, _
            ByVal cFields As String, ByVal cHeaders As String, ByVal cTitle As String, _
            ByVal cFormat As String, ByVal cWidth As String)

        Dim oExcel As New Excel.Application

        If oExcel Is Nothing Then
            Call msg.Alert("ERROR: EXCEL couldn't be started!", typeMSG.Critical)
            System.Environment.ExitCode = 0
            Return
        End If

        oExcel.Visible = True
        ' The xlWBATWorksheet template gives a workbook with a single sheet, which is the one
        ' taken next.
        Dim oBooks As Excel.Workbook = oExcel.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
        Dim oSheet As Excel.Worksheet = oBooks.Worksheets(1)
        If (oSheet Is Nothing) Then _
            Call msg.Alert("ERROR: worksheet == null", typeMSG.Critical)
        oSheet.Cells.Font.Name = "Times New Roman"
        oSheet.Cells.Font.Size = 11

        Dim dt As DataTable
        oSheet.Range("A2:E2", Missing.Value).Select()
        oSheet.Range("A2:E2", Missing.Value).MergeCells = True
        oSheet.Range("A2:E2", Missing.Value).Merge(Missing.Value)

        '================ TIEU DE BANG BIEU
        Dim cell As Object = oSheet.Range("A2", Missing.Value)
        cell.Value2 = UCase(cTitle).Trim
        cell.Font.Size = 16
        cell.Font.Bold = True

        '================ DIEN TEN CAC COT VA TAO NEN CHO CAC COT
        Dim col As Short
        Dim cols As Short
        cols = Convert.ToInt16(foxORA.GetWordCount(cFields, ","c))

        For col = 1 To cols
            Dim cName As String
            Dim nWidth As Short

            cName = Trim(foxORA.GetWordNum(cHeaders, col, ","c))
            nWidth = Convert.ToInt16(foxORA.GetWordNum(cWidth, col, ","c))

            ' The column letter comes from the character code of cFirstCol, so column 3 gives 'A'
            ' + 2 = 'C'.
            Dim ocell As Object = oSheet.Range(Convert.ToChar(Convert.ToInt16(cFirstCol) + col - 1) + Convert.ToString(iHeaderRow), Missing.Value)
            ocell.Value2 = cName
            ocell.Font.Bold = True
            ocell.Font.Color = RGB(0, 0, 0)
            ocell.Interior.Color = RGB(70, 255, 163)
        Next

        '================ DIEN CAC DU LIEU CUA BANG BIEU
        dt = dv.Table

        col = 1
        ' The loop follows dv.Count and dv.Item, so the view's filter and sort decide the rows.
        ' View row 0 lands on sheet row iFirstRow, which is 5.
        Dim lastRow As Integer = dv.Count

        Dim cName1 As String
        Dim cFormat1 As String

        ' Any exception stops filling at that point. Cells already written stay, and the method
        ' goes on to autofit the columns.
        Try
            While col <= cols
                cName1 = Trim(foxORA.GetWordNum(cFields, col, ","c))
                cFormat1 = Trim(foxORA.GetWordNum(cFormat, col, ","c))

                ' A '~' in a field entry is removed before the column lookup, so "~amount" reads
                ' column amount.
                If InStr(cName1, "~") > 0 Then
                    cName1 = Replace(cName1, "~", "")
                End If

                Dim drv As DataRowView
                Dim i As Integer
                For i = 1 To lastRow
                    drv = dv.Item(i - 1)

                    Dim ocell As Object = oSheet.Range(Convert.ToChar(Convert.ToInt16(cFirstCol) + col - 1) + Convert.ToString(iFirstRow + i - 1), Missing.Value)
                    ' A DateTime column always gets dd/MM/yyyy, whatever its format entry says.
                    ' Other columns fall back to text "@" unless their format contains '#'. The
                    ' format goes first, so that Excel keeps a text such as 00123 as it is.
                    If dt.Columns(cName1).DataType Is System.Type.GetType("System.DateTime") Then
                        ocell.NumberFormat = "dd/MM/yyyy"
                    ElseIf (InStr(cFormat1, "#") > 0) Then
                        ocell.NumberFormat = cFormat1
                    Else
                        ocell.NumberFormat = "@"
                    End If
                    ocell.Value2 = drv(cName1)
                Next

                col = col + 1
            End While

        Catch
        End Try

        ' The range runs from cFirstCol to the letter cols places past it, so 3 columns give
        ' "A:D".
        Dim oColumns As Object = oSheet.Columns(cFirstCol + ":" + Convert.ToChar(Convert.ToInt16(cFirstCol) + cols), Missing.Value)
        oColumns.autoFit()

        Try
            ' Marking the book unsaved makes Excel prompt before closing. Dropping oExcel releases
            ' only this reference, and the window stays open for the user.
            oBooks.Saved = False
            oExcel = Nothing

        Catch ex As COMException
            Console.WriteLine("User closed Excel manually, so we don't have to do that")

        End Try
    End Sub

End Class
