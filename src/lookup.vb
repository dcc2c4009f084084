' Looks up a code in a database table and returns the matching DataRow, or opens a modal grid
' dialog so the user can pick a row. The first Lookup reads its settings from the tblLookup row
' named by a code and passes them to the second Lookup. The second returns an exact match at once,
' and only when there is none does it load the candidate rows into a filterable, sorted DataView.
' It then builds the form and its controls at run time. The nested form, the filter button and
' filter2 work only through the shared fields that the second Lookup assigns before the dialog
' opens.
Option Explicit On
Imports System.Data.SQLite
Imports System.Data
Imports System.Drawing

' setting for table lookup
Public Class lookup
    ''' <summary>
    ''' Finds the tblLookup row whose Code matches cCode, ignoring case and outer spaces, with
    ''' quotes doubled. It turns that row's columns into arguments for the second overload.
    ''' </summary>
    Public Shared Function Lookup(ByVal sysConn As SQLiteConnection, ByVal cn As SQLiteConnection, ByVal cCode As String, ByVal cLookup As String, ByVal cKey As String, ByVal cKeyCheck As String) As DataRow
        Dim nDfOpr As Integer, nDfField As Integer
        Dim cField As String, cTable As String, cOrder As String, cKeyLP As String, cFields As String
        Dim cHeaders As String, cFormat As String, cWidth As String, cTitle As String
        Dim cFilter As String = "UPPER(Code) = '" & cCode.ToUpper.Trim.Replace("'", "''") & "'"
        Dim toRow As DataRow = sqlite.GetRow(sysConn, "tblLookup", cFilter)
        ' Both defaults are 1-based indexes into the field and operator combos; 0 or less leaves
        ' that combo without a selection.
        nDfField = CInt(toRow("nfielddf"))
        nDfOpr = CInt(toRow("noprdf"))
        cField = Trim(toRow("cField"))
        cTable = Trim(toRow("cTable"))
        cOrder = Trim(toRow("cOrder"))
        cKeyLP = Trim(toRow("cKey"))
        ' The table's own condition and the caller's are each wrapped in parentheses, so an OR
        ' inside either keeps its grouping; for example "Active=1" and "Type='A'" give "(Active=1)
        ' AND (Type='A')".
        cKeyLP = "(" & cKeyLP & ") AND (" & cKey & ")"
        cFormat = Trim(toRow("Formats"))
        cWidth = Trim(toRow("Widths"))
        cFields = Trim(toRow("Fields"))
        cHeaders = Trim(toRow("Headers"))
        cTitle = Trim(toRow("Title"))
        toRow = Nothing
        Return (Lookup(cn, cLookup, cField, cTable, cOrder, cKeyLP, cKeyCheck, cFields, cHeaders, cFormat, cWidth, _
             cTitle, nDfField, nDfOpr))
    End Function
    ''' <summary>
    ''' Tries an exact match of cLookup on cField within cKey first, and returns it without showing
    ''' a dialog. Otherwise it shows every row that satisfies cKey, sorted by cOrder. It returns
    ''' Nothing when cKey selects no rows or the dialog closes without OK.
    ''' </summary>
    Public Shared Function Lookup(ByVal Cn As SQLiteConnection, ByVal cLookup As String, _
             ByVal cField As String, ByVal cTable As String, ByVal cOrder As String, _
             ByVal cKey As String, ByVal cKeyCheck As String, _
             ByVal cFields As String, ByVal cHeaders As String, ByVal cFormat As String, _
             ByVal cWidth As String, ByVal cTitle As String, _
             ByVal nDfF As Integer, ByVal nDfO As Integer) As DataRow
        Dim objReturn As DataRow
        Dim k As Long

        ' search ----------------------
        ' ------------------------------
        strFields = cFields
        ds = New DataSet
        dv = New DataView
        ' cLookup is converted by sqlite.ConvertQMC2SQL before it is compared with cField; cKey is
        ' inserted as given.
        objReturn = sqlite.GetRow(Cn, cTable, "(" + cField + "=" + sqlite.ConvertQMC2SQL(cLookup) + ") AND (" + cKey + ")")
        If IsNothing(objReturn) Then
            Dim objForm As frmLookup
            Dim nHeight As Long, nWidth As Long

            Dim objFilter As searchkey, cSql As String
            Dim objColumn As DataGridTextBoxColumn
            Dim objBool As DataGridBoolColumn
            Dim objStyle As DataGridTableStyle
            Dim tipFilter As ToolTip

            ' cKey and cOrder are placed in the statement unchanged, so cOrder must be a valid
            ' ORDER BY list for cTable.
            cSql = "SELECT * FROM " & cTable & " WHERE " & cKey & " ORDER BY " & cOrder

            sqlite.SQLRetrieve(Cn, cSql, cTable, ds)

            If ds.Tables(cTable).Rows.Count <= 0 Then
                objReturn = Nothing
                Exit Function
            End If
            dv.Table = ds.Tables(cTable)
            ' cKeyCheck is a DataView RowFilter expression, in which strings are joined with "+",
            ' not "||". When it matches no row, "1=1" shows all loaded rows instead of an empty
            ' grid.
            dv.RowFilter = Replace(cKeyCheck, "||", "+")
            If dv.Count < 1 Then
                dv.RowFilter = "1=1"
            End If

            iRow = 0
            ' The start row is searched only when cOrder names a single column, because the loop
            ' reads cOrder as one column name. Otherwise iRow stays 0. For sorted values "A", "C",
            ' "E", a cLookup of "B" stops at index 1 ("C").
            If InStr(cOrder, ",") = 0 Then
                sqlite.SetOrderTo(cOrder, dv)

                ' This stops at the last row, so iRow stays within the view even when every
                ' value is below cLookup. It is a position in the sorted and filtered view, and
                ' frmLookup's Load handler moves the grid cursor to it.
                While iRow < dv.Count - 1
                    If Trim(dv(iRow).Item(cOrder)) >= Trim(cLookup) Then
                        Exit While
                    End If
                    iRow = iRow + 1
                End While
            End If

            objForm = New frmLookup
            With objForm
                ' The form ends up 600 wide and 300 high. Because StartPosition is CenterScreen,
                ' ShowDialog centres it, whatever Top and Left were set to here.
                nHeight = .Height : nWidth = .Width
                .Top = 1 : .Left = 1
                .Height = 300 : .Width = 600
                With objForm
                    .Top = .Top - (.Height - nHeight) / 2
                    .Left = .Left - (.Width - nWidth) / 2
                End With
                .Icon = SystemIcons.Application
                .Text = cTitle
                .StartPosition = FormStartPosition.CenterScreen
            End With

            ' These controls are created anew on each call and stored in shared fields, which
            ' frmLookup, FilterButton and filter2 read.
            grdLookup = New gridLookup
            cboLookup = New ComboBox
            cboOpr = New cboLookupFields
            txtValue = New TextBox
            AddHandler txtValue.KeyPress, AddressOf Obj.txtKeyPressEnter
            ' Because filter2 runs on Validated, leaving the text box applies the same filter as
            ' clicking the filter button.
            AddHandler txtValue.Validated, AddressOf filter2
            cmdFilter = New FilterButton
            tipFilter = New ToolTip
            tipFilter.SetToolTip(cmdFilter, IIf(Reg.GetRegistryKey("Language") = "V", "Lọc số liệu", "Filter"))

            With grdLookup
                .Top = 0 : .Left = 0 : .CaptionVisible = False
                ' The grid fills the form except a 70-pixel strip at the bottom, where the combos,
                ' text box and buttons sit.
                .Width = objForm.Width - 18 : .Height = objForm.Height - 70
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                .ReadOnly = True
                .DataSource = dv : .BackgroundColor = Color.White
                ' MappingName must equal the DataTable name given to SQLRetrieve, or the grid
                ' ignores these column styles.
                objStyle = New DataGridTableStyle : .TableStyles.Add(objStyle) : objStyle.MappingName = cTable

                ' cFields, cHeaders, cFormat and cWidth are parallel comma lists read by the same
                ' 1-based k. A field marked with "~" becomes a checkbox column, so
                ' "Code,Name,~Active" gives two text columns and a checkbox column on Active. Each
                ' header is added to cboLookup in the same order, so combo index k-1 names field
                ' k.
                For k = 1 To fox.GetWordCount(cFields, ","c)
                    If InStr(Trim(fox.GetWordNum(cFields, k, ","c)), "~") = 0 Then
                        objColumn = New DataGridTextBoxColumn
                        objColumn.MappingName = Trim(fox.GetWordNum(cFields, k, ","c))
                        objColumn.HeaderText = Trim(fox.GetWordNum(cHeaders, k, ","c))

                        cboLookup.Items.Add(Trim(fox.GetWordNum(cHeaders, k, ","c)))

                        objColumn.Format = Trim(fox.GetWordNum(cFormat, k, ","c))
                        ' A format containing "#" is treated as numeric: the column and its edit
                        ' box are right-aligned and a period is appended to the header.
                        If InStr(objColumn.Format, "#") > 0 Then
                            objColumn.HeaderText = Trim(fox.GetWordNum(cHeaders, k, ","c)) & "."
                            objColumn.Alignment = HorizontalAlignment.Right
                            objColumn.TextBox.TextAlign = HorizontalAlignment.Right
                        End If
                        ' Val turns a missing or non-numeric width into 0.
                        objColumn.Width = Val(Trim(fox.GetWordNum(cWidth, k, ","c)))
                        objStyle.GridColumnStyles.Add(objColumn)
                    Else
                        objBool = New DataGridBoolColumn
                        objBool.FalseValue = False : objBool.TrueValue = True
                        objBool.AllowNull = False : objBool.NullValue = False
                        objBool.MappingName = Replace(Trim(fox.GetWordNum(cFields, k, ","c)), "~", "")
                        objBool.HeaderText = Trim(fox.GetWordNum(cHeaders, k, ","c))

                        cboLookup.Items.Add(Trim(fox.GetWordNum(cHeaders, k, ","c)))

                        objBool.Alignment = HorizontalAlignment.Center
                        objBool.Width = Val(Trim(fox.GetWordNum(cWidth, k, ","c)))
                        objStyle.GridColumnStyles.Add(objBool)
                    End If
                Next k

                If nDfF > 0 Then cboLookup.SelectedIndex = nDfF - 1
                .Visible = True
            End With

            '
            ' maintain datagrid & combo 
            '
            objFilter = New searchkey(grdLookup, dv)

            With cboLookup
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
                .Top = grdLookup.Top + grdLookup.Height + 5
                .Width = 170
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Visible = True
            End With

            With cboOpr
                ' The order of these items defines nDfO: 1 is LIKE, 2 is "=", and 7 is "<>".
                .Items.Add("LIKE") : .Items.Add("=")
                .Items.Add(">") : .Items.Add(">=")
                .Items.Add("<") : .Items.Add("<=")
                .Items.Add("<>")
                .Anchor = cboLookup.Anchor
                .Top = cboLookup.Top
                .Left = cboLookup.Left + cboLookup.Width
                .Width = 50
                .DropDownStyle = ComboBoxStyle.DropDownList
                If nDfO > 0 Then .SelectedIndex = nDfO - 1
                .Visible = True
            End With

            With txtValue
                .Anchor = cboLookup.Anchor
                .Top = cboLookup.Top : .Left = cboOpr.Left + cboOpr.Width
                .Width = 150
                .Visible = True
            End With

            With cmdFilter
                .Anchor = cboLookup.Anchor
                .Top = cboLookup.Top : .Height = cboLookup.Height
                .Left = txtValue.Left + txtValue.Width + 3
                .Text = IIf(Reg.GetRegistryKey("Language") = "V", "Lọc", "Filter")
                .Width = 35
                .Visible = True
            End With

            ' ReturnButton sets DialogResult.OK, so clicking it closes the modal form with OK.
            Dim cmdSelect As New ReturnButton
            tipFilter.SetToolTip(cmdSelect, IIf(Reg.GetRegistryKey("Language") = "V", "Chọn", "Select"))
            With cmdSelect
                .Anchor = cboLookup.Anchor
                .Top = cboLookup.Top : .Height = cboLookup.Height
                .Left = cmdFilter.Left + cmdFilter.Width + 25
                .Width = 75
                .Visible = True
            End With

            objForm.Controls.Add(grdLookup)
            objForm.Controls.Add(cboLookup)
            objForm.Controls.Add(cboOpr)
            objForm.Controls.Add(txtValue)
            objForm.Controls.Add(cmdFilter)
            objForm.Controls.Add(cmdSelect)
            ' Only OK (the select button or Enter) takes the row; closing the dialog takes none.
            If objForm.ShowDialog() = DialogResult.OK Then iRow = grdLookup.CurrentRowIndex Else iRow = -1
            objForm.Dispose() : tipFilter.Dispose()
            ' CurrentRowIndex is a position in dv after its sort and filter, so dv(iRow).Row gives
            ' the DataRow the user saw at that position.
            If iRow < 0 Then objReturn = Nothing Else objReturn = dv(iRow).Row
        End If
        Return (objReturn)

    End Function
    ''' <summary>
    ''' Shared state for one lookup, overwritten by each call to the second Lookup. iRow carries the
    ''' start row into frmLookup's Load and then the chosen row.
    ''' </summary>
    Public Shared ds As DataSet, dv As DataView, strFields As String, iRow As Long, _
           grdLookup As gridLookup, cboLookup As ComboBox, cboOpr As ComboBox, _
           cmdFilter As Button, txtValue As TextBox

    ' form for datagrid
    Private Class frmLookup : Inherits Form
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Moves the grid cursor to column 0 of row iRow, the first row at or after cLookup in sort
        ''' order.
        ''' </summary>
        Private Sub Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            Dim objCell As DataGridCell
            objCell = New DataGridCell(iRow, 0)
            grdLookup.CurrentCell = objCell
        End Sub
    End Class

    ' inheritance combobox
    Private Class cboLookupFields : Inherits ComboBox
        Public Sub New()
            MyBase.New()
        End Sub
        Private Sub IndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SelectedIndexChanged
        End Sub
    End Class

    ' inheritance commandbutton
    Private Class FilterButton : Inherits Button
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Builds a DataView filter from the chosen column, the operator and the text, and clears
        ''' the filter when the text is blank. On a string column, LIKE matches anywhere, and "="
        ''' becomes a starts-with LIKE: "ab" with "=" on Name gives "Name LIKE 'ab%'". Any exception
        ''' is caught and the handler ends without a message.
        ''' </summary>
        Private Sub Filter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
            Dim Value As String, cField As String, cOpr As String
            Dim [cType] As String
            Dim cFilter As String
            Try
                Value = Trim(txtValue.Text)
                If Value = "" Then
                    sqlite.SetFilterTo("", dv)
                    Exit Sub
                End If
                ' Removes the "~" checkbox marker so the name matches the DataTable column.
                cField = Replace(Trim(fox.GetWordNum(strFields, cboLookup.SelectedIndex + 1, ","c)), "~", "")
                cOpr = Trim(cboOpr.Text)
                [cType] = dv.Table.Columns(cField).DataType.ToString
                ' The test uses the .NET type name of the column in the loaded table, not the
                ' database's declared type.
                If ([cType] = "System.Char") OrElse ([cType] = "System.String") Then
                    ' for charater
                    Value = Replace(Value, "'", "''")
                    Select Case Trim(cOpr)
                        Case "LIKE"
                            Value = "'%" & Value & "%'"
                        Case "="
                            cOpr = "LIKE"
                            Value = "'" & Value & "%'"
                        Case Else
                            Value = "'" & Value & "'"
                    End Select
                Else
                    ' Values for the listed numeric and Boolean types, and for any type not named
                    ' here, go into the filter unquoted.
                    If ([cType] <> "System.Byte") AndAlso ([cType] <> "System.SByte") _
                        AndAlso ([cType] <> "System.Int16") AndAlso ([cType] <> "System.Int32") _
                        AndAlso ([cType] <> "System.Int64") AndAlso ([cType] <> "System.Decimal") _
                        AndAlso ([cType] <> "System.Double") AndAlso ([cType] <> "System.Integer") _
                        AndAlso ([cType] <> "System.Long") AndAlso ([cType] <> "System.Sort") _
                        AndAlso ([cType] <> "System.Single") AndAlso ([cType] <> "System.Boolean") Then
                        ' for date type
                        If ([cType] = "System.Date") OrElse ([cType] = "System.DateTime") Then
                            ' The first two "/"-separated parts of the text swap places inside
                            ' #...#, so the text is read day first and rewritten month first.
                            Value = "#" & Trim(fox.GetWordNum(Trim(txtValue.Text), 2, "/"c)) & _
                                     "/" & Trim(fox.GetWordNum(Trim(txtValue.Text), 1, "/"c)) & _
                                     "/" & Trim(fox.GetWordNum(Trim(txtValue.Text), 3, "/"c)) & "#"
                        End If
                    End If
                End If

                ' The operator text from cboOpr goes in as typed, except that "=" on a string
                ' column was changed to LIKE above.
                cFilter = cField & " " & cOpr & " " & Value

                sqlite.SetFilterTo(cFilter, dv)
            Catch exc As Exception
            End Try
        End Sub
    End Class
    Private Class ReturnButton : Inherits Button
        Public Sub New()
            MyBase.New()
            ' The caption is the 13th comma-separated word of the "MsgText" registry value.
            Me.Text = fox.GetWordNum(Reg.GetRegistryKey("MsgText"), 13, ","c)
            Me.DialogResult = DialogResult.OK
        End Sub
    End Class
    ''' <summary>
    ''' Uses the same filter-building logic as FilterButton's Click handler, but runs from the text
    ''' box's Validated event. Like that handler, it reads only the shared fields.
    ''' </summary>
    Public Shared Sub filter2(ByVal sender As Object, ByVal e As EventArgs)
        Dim Value As String, cField As String, cOpr As String
        Dim [cType] As String
        Dim cFilter As String
        Try
            Value = Trim(txtValue.Text)
            If Value = "" Then
                sqlite.SetFilterTo("", dv)
                Exit Sub
            End If
            cField = Replace(Trim(fox.GetWordNum(strFields, cboLookup.SelectedIndex + 1, ","c)), "~", "")
            cOpr = Trim(cboOpr.Text)
            [cType] = dv.Table.Columns(cField).DataType.ToString
            If ([cType] = "System.Char") OrElse ([cType] = "System.String") Then
                ' for charater
                Value = Replace(Value, "'", "''")
                Select Case Trim(cOpr)
                    Case "LIKE"
                        Value = "'%" & Value & "%'"
                    Case "="
                        cOpr = "LIKE"
                        Value = "'" & Value & "%'"
                    Case Else
                        Value = "'" & Value & "'"
                End Select
            Else
                If ([cType] <> "System.Byte") AndAlso ([cType] <> "System.SByte") _
                    AndAlso ([cType] <> "System.Int16") AndAlso ([cType] <> "System.Int32") _
                    AndAlso ([cType] <> "System.Int64") AndAlso ([cType] <> "System.Decimal") _
                    AndAlso ([cType] <> "System.Double") AndAlso ([cType] <> "System.Integer") _
                    AndAlso ([cType] <> "System.Long") AndAlso ([cType] <> "System.Sort") _
                    AndAlso ([cType] <> "System.Single") AndAlso ([cType] <> "System.Boolean") Then
                    ' for date type
                    If ([cType] = "System.Date") OrElse ([cType] = "System.DateTime") Then
                        ' Swaps the first two "/"-separated parts inside #...#, as in
                        ' FilterButton, turning day-first text into month-first.
                        Value = "#" & Trim(fox.GetWordNum(Trim(txtValue.Text), 2, "/"c)) & _
                                 "/" & Trim(fox.GetWordNum(Trim(txtValue.Text), 1, "/"c)) & _
                                 "/" & Trim(fox.GetWordNum(Trim(txtValue.Text), 3, "/"c)) & "#"
                    End If
                End If
            End If

            ' The result has the form "column operator value", as in FilterButton, and becomes
            ' dv's RowFilter through sqlite.SetFilterTo.
            cFilter = cField & " " & cOpr & " " & Value

            sqlite.SetFilterTo(cFilter, dv)
        Catch exc As Exception
        End Try
    End Sub
End Class
