Imports System.data.oleDb
Imports System.Data.SQLite
Imports System.Data.OracleClient
Imports System.Drawing.Point
Imports Excel = Microsoft.Office.Interop.Excel

Public Class lookupORA
    Public Shared ds As DataSet
    Public Shared dv As DataView
    ''' <summary>
    ''' Comma-separated field names in grid order, where a "~" marks a checkbox column; FilterButton
    ''' indexes into it with the field combo's position.
    ''' </summary>
    Public Shared strFields As String
    ''' <summary>
    ''' Row index in dv: before the dialog it is the starting row, after it the chosen row, with -1
    ''' meaning nothing was chosen.
    ''' </summary>
    Public Shared iRow As Long
    Public Shared grdLookup As gridLookup
    Public Shared cboLookup As ComboBox
    Public Shared cboOpr As ComboBox
    Public Shared cmdFilter As Button
    Public Shared txtValue As TextBox

    ''' <summary>
    ''' Expects a tblLookup row whose Code equals cCode, and copies that row's settings into the
    ''' arguments of the full overload.
    ''' </summary>
    Public Shared Function Lookup(toConn As SQLiteConnection, toConnORA As OracleConnection, cCode As String, _
                ByVal cLookup As String, ByVal cKey As String, ByVal cKeyCheck As String) As DataRow
        Dim nDfF, nDfO As Integer
        Dim cTitle As String
        Dim cField, cTable, cOrder, cKeyLookup As String
        Dim cFields, cFormat, cWidth, cHeaders As String
        ' Single quotes in the code are doubled so the code stays one literal inside the filter.
        Dim cFilter As String = "Code = '" + Replace(cCode, "'", "''") + "'"
        Dim toRow As DataRow = sqlite.GetRow(toConn, "tblLookup", cFilter)
        nDfF = toRow("nfielddf")
        nDfO = toRow("noprdf")
        cField = Trim(toRow("cField"))
        cTable = Trim(toRow("cTable"))
        cOrder = Trim(toRow("cOrder"))
        cKeyLookup = Trim(toRow("cKey"))
        ' The stored key and the caller's key must both hold; for example "Active=1" and
        ' "Branch='01'" become "(Active=1) AND (Branch='01')".
        cKeyLookup = "(" + cKeyLookup + ") AND (" + cKey + ")"
        cFormat = Trim(toRow("Formats"))
        cWidth = Trim(toRow("Widths"))
        cFields = Trim(toRow("Fields"))
        cHeaders = Trim(toRow("Headers"))
        cTitle = Trim(toRow("Title"))
        toRow = Nothing
        Return Lookup(toConn, toConnORA, cLookup, cField, cTable, cOrder, cKeyLookup, cKeyCheck, cFields, cHeaders, cFormat, cWidth, cTitle, nDfF, nDfO)
    End Function
    ''' <summary>
    ''' cKey, cOrder, cField and cTable are pasted into SQL as given, so they must already be valid
    ''' Oracle expressions and names.
    ''' </summary>
    Public Shared Function Lookup(ByVal toConn As SQLiteConnection, toConnORA As OracleConnection, ByVal cLookup As String, ByVal cField As String, ByVal cTable As String, ByVal cOrder As String, _
                ByVal cKey As String, ByVal cKeyCheck As String, ByVal cFields As String, ByVal cHeaders As String, _
                ByVal cFormat As String, ByVal cWidth As String, ByVal cTitle As String, ByVal nDfF As Integer, _
                ByVal nDfO As Integer) As DataRow
        strFields = cFields
        ds = New DataSet
        dv = New DataView
        Dim toRow As DataRow
        ' An exact match on the lookup field that also meets the key is returned at once, and no
        ' dialog is shown.
        toRow = Oracle.GetRow(toConnORA, cTable, "(" + cField + "=" + Oracle.ConvertQMC2ORA(cLookup) + ") AND (" + cKey + ")")
        If IsNothing(toRow) = False Then
            Return toRow
        End If

        Dim cSQL As String = "SELECT * FROM " + cTable + " WHERE " + cKey + " ORDER BY " + cOrder
        Oracle.ORARetrieve(toConnORA, cSQL, cTable, ds)

        ' When no row meets the key, the result is Nothing and no dialog is shown.
        If ds.Tables(cTable).Rows.Count <= 0 Then
            Return Nothing
        End If
        dv.Table = ds.Tables(cTable)
        ' Oracle's "||" concatenation is rewritten as "+", which DataView filter expressions use
        ' to join strings.
        dv.RowFilter = Replace(cKeyCheck, "||", "+")
        ' If the check filter leaves no rows, the view falls back to showing them all, so dv.Count
        ' is at least one from here on.
        If dv.Count < 1 Then dv.RowFilter = "1=1"

        lookupORA.iRow = 0
        ' The start row is searched only for a single-column order; a multi-column order keeps row
        ' 0.
        If InStr(cOrder, ",") = 0 Then
            Oracle.SetOrderTo(cOrder, dv)
            ' The loop stops one short of the end, so when no value reaches cLookup the last row
            ' is chosen; with values "A01", "A05", "B02" and lookup "A03", iRow ends at 1.
            While lookupORA.iRow < dv.Count - 1
                If Trim(dv(lookupORA.iRow)(cOrder)) >= Trim(cLookup) Then
                    Exit While
                End If
                lookupORA.iRow = lookupORA.iRow + 1
            End While
        End If

        Dim grdFrm As New lookupORA.frmLookup
        With grdFrm
            Dim nOldHeight As Long = .Height, nOldWidth As Long = .Width
            .Top = 1
            .Left = 1
            .Height = 300
            .Width = 600
            .Top = .Top - ((.Height - nOldHeight) / 2)
            .Left = .Left - ((.Width - nOldWidth) / 2)
            .Icon = System.Drawing.SystemIcons.Application
            .Text = cTitle
            .StartPosition = FormStartPosition.CenterScreen
        End With

        lookupORA.grdLookup = New gridLookup
        lookupORA.cboLookup = New ComboBox
        lookupORA.cboOpr = New lookupORA.cboLookupFields
        lookupORA.txtValue = New TextBox
        lookupORA.cmdFilter = New lookupORA.FilterButton
        Dim tooltip1 As New ToolTip
        tooltip1.SetToolTip(cmdFilter, IIf(Reg.GetRegistryKey("Language") = "V", "Lọc số liệu", "Filter"))
        With lookupORA.grdLookup
            .Top = 0
            .Left = 0
            .CaptionVisible = False
            .Width = grdFrm.Width - 6
            ' Leaves 58 pixels under the grid for the row of filter controls.
            .Height = grdFrm.Height - 58
            .Anchor = (AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right)
            .ReadOnly = True
            .DataSource = dv
            .BackgroundColor = Color.White
            Dim ts1 As New DataGridTableStyle()
            .TableStyles.Add(ts1)
            ts1.MappingName = cTable
            Dim j As Long
            ' Position j in cFields picks the header, format and width at the same position j in
            ' their own comma lists.
            For j = 1 To GetWordCount(cFields, ","c)
                If InStr(Trim(GetWordNum(cFields, j, ","c)), "~") = 0 Then
                    Dim ColumnGridText As New DataGridTextBoxColumn
                    ColumnGridText.MappingName = Trim(GetWordNum(cFields, j, ","c))
                    ColumnGridText.HeaderText = Trim(GetWordNum(cHeaders, j, ","c))
                    ' Headers go into the combo in field order, so its SelectedIndex + 1 maps back
                    ' to the field number in strFields.
                    lookupORA.cboLookup.Items.Add(Trim(GetWordNum(cHeaders, j, ","c)))
                    ColumnGridText.Format = Trim(GetWordNum(cFormat, j, ","c))
                    ' A format with "#" is treated as numeric: the column is right-aligned and its
                    ' header gets a trailing ".".
                    If InStr(ColumnGridText.Format, "#") > 0 Then
                        ColumnGridText.HeaderText = Trim(GetWordNum(cHeaders, j, ","c)) + "."
                        ColumnGridText.Alignment = HorizontalAlignment.Right
                        ColumnGridText.TextBox.TextAlign = HorizontalAlignment.Right
                    End If
                    ColumnGridText.Width = Val(Trim(GetWordNum(cWidth, j, ","c)))
                    ts1.GridColumnStyles.Add(ColumnGridText)
                Else
                    Dim ColumnGridBool As New DataGridBoolColumn
                    ColumnGridBool.FalseValue = False
                    ColumnGridBool.TrueValue = True
                    ColumnGridBool.AllowNull = False
                    ColumnGridBool.NullValue = False
                    ColumnGridBool.MappingName = Replace(Trim(GetWordNum(cFields, j, ","c)), "~", "")
                    ColumnGridBool.HeaderText = Trim(GetWordNum(cHeaders, j, ","c))
                    lookupORA.cboLookup.Items.Add(Trim(GetWordNum(cHeaders, j, ","c)))
                    ColumnGridBool.Alignment = HorizontalAlignment.Center
                    ColumnGridBool.Width = Val(Trim(GetWordNum(cWidth, j, ","c)))
                    ts1.GridColumnStyles.Add(ColumnGridBool)
                End If
            Next
            ' nDfF is a 1-based default field; zero leaves the combo with no selection.
            If nDfF > 0 Then lookupORA.cboLookup.SelectedIndex = nDfF - 1
            .Visible = True
        End With
        Dim skey As New searchkey(lookupORA.grdLookup, dv)

        With lookupORA.cboLookup
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            .Top = lookupORA.grdLookup.Top + lookupORA.grdLookup.Height + 2
            .Width = 170
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Visible = True
        End With

        With lookupORA.cboOpr
            ' The order of these items fixes the meaning of nDfO: 1 is LIKE, 2 is "=", and so on
            ' up to 7 for "<>".
            .Items.Add("LIKE")
            .Items.Add("=")
            .Items.Add(">")
            .Items.Add(">=")
            .Items.Add("<")
            .Items.Add("<=")
            .Items.Add("<>")
            .Anchor = lookupORA.cboLookup.Anchor
            .Top = lookupORA.cboLookup.Top
            .Left = lookupORA.cboLookup.Left + lookupORA.cboLookup.Width
            .Width = 50
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' nDfO is a 1-based default operator; zero leaves it unselected.
            If nDfO > 0 Then .SelectedIndex = nDfO - 1
            .Visible = True
        End With

        With lookupORA.txtValue
            .Anchor = lookupORA.cboLookup.Anchor
            .Top = lookupORA.cboLookup.Top
            .Left = lookupORA.cboOpr.Left + lookupORA.cboOpr.Width
            .Width = 150
            .Visible = True
        End With
        With lookupORA.cmdFilter
            .Anchor = lookupORA.cboLookup.Anchor
            .Top = lookupORA.cboLookup.Top
            .Height = lookupORA.cboLookup.Height
            .Left = lookupORA.txtValue.Left + lookupORA.txtValue.Width + 3
            .Text = "!"
            .Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            .Width = 30
            .ForeColor = Color.Blue
            .Visible = True
        End With
        Dim btnReturn As New lookupORA.ReturnButton
        tooltip1.SetToolTip(btnReturn, IIf(Reg.GetRegistryKey("Language") = "V", "Chọn", "Select"))
        With btnReturn
            .Anchor = lookupORA.cboLookup.Anchor
            .Top = lookupORA.cboLookup.Top
            .Height = lookupORA.cboLookup.Height
            .Left = lookupORA.cmdFilter.Left + lookupORA.cmdFilter.Width + 25
            .Width = 75
            .Visible = True
        End With

        grdFrm.Controls.Add(lookupORA.grdLookup)
        grdFrm.Controls.Add(lookupORA.cboLookup)
        grdFrm.Controls.Add(lookupORA.cboOpr)
        grdFrm.Controls.Add(lookupORA.txtValue)
        grdFrm.Controls.Add(lookupORA.cmdFilter)
        grdFrm.Controls.Add(btnReturn)
        ' Only OK (the select button or Enter) takes the row; closing the dialog takes none.
        If grdFrm.ShowDialog() = DialogResult.OK Then lookupORA.iRow = lookupORA.grdLookup.CurrentRowIndex Else lookupORA.iRow = -1
        ' The font was made for this call only, so it is disposed along with the form.
        grdFrm.Dispose() : tooltip1.Dispose() : lookupORA.cmdFilter.Font.Dispose()
        If lookupORA.iRow < 0 Then
            toRow = Nothing
        Else
            ' iRow indexes the view, which may be sorted and filtered, so the row is taken through
            ' dv and not from the table.
            toRow = lookupORA.dv.Item(lookupORA.iRow).Row
        End If
        Return toRow
    End Function
    Private Class frmLookup
        Inherits Form
        ''' <summary>
        ''' On load, the grid's current cell moves to the start row found before the dialog opened.
        ''' </summary>
        Private Sub Init(sender As Object, e As EventArgs) Handles MyBase.Load
            Dim index As DataGridCell = New DataGridCell(lookupORA.iRow, 0)
            lookupORA.grdLookup.CurrentCell = index
        End Sub
    End Class
    Private Class cboLookupFields
        Inherits ComboBox
        Private Sub IndexChanged(sender As Object, e As EventArgs) Handles MyBase.SelectedIndexChanged
        End Sub
    End Class
    Private Class FilterButton
        Inherits Button

        ''' <summary>
        ''' Builds a DataView filter of the form field, operator, value from the three controls;
        ''' empty text clears the filter.
        ''' </summary>
        Private Sub Filter(sender As Object, e As EventArgs) Handles MyBase.Click
            Try
                Dim cVal, cOpr, cFld, cFilter, [cType] As String
                cVal = Trim(lookupORA.txtValue.Text)
                If cVal = "" Then
                    Oracle.SetFilterTo("", lookupORA.dv)
                    Exit Sub
                End If

                ' The "~" checkbox marker is stripped so the name matches the real column.
                cFld = Replace(Trim(GetWordNum(lookupORA.strFields, lookupORA.cboLookup.SelectedIndex + 1, ","c)), "~", "")
                cOpr = Trim(lookupORA.cboOpr.Text)

                [cType] = lookupORA.dv.Table.Columns(cFld).DataType.ToString
                ' Text columns always use quoted values: LIKE becomes a contains match ('%ab%'),
                ' "=" becomes a prefix LIKE ('ab%'), and any other operator compares the quoted
                ' text directly.
                If [cType] = "System.Char" OrElse [cType] = "System.String" Then
                    cVal = Replace(cVal, "'", "''")
                    Select Case Trim(cOpr)
                        Case "LIKE"
                            cVal = "'%" + cVal + "%'"
                        Case "="
                            cOpr = "LIKE"
                            cVal = "'" + cVal + "%'"
                        Case Else
                            cVal = "'" + cVal + "'"
                    End Select

                ElseIf [cType] = "System.Byte" OrElse _
                        [cType] = "System.SByte" OrElse _
                        [cType] = "System.Int16" OrElse _
                        [cType] = "System.Int32" OrElse _
                        [cType] = "System.Int64" OrElse _
                        [cType] = "System.Decimal" OrElse _
                        [cType] = "System.Double" OrElse _
                        [cType] = "System.Integer" OrElse _
                        [cType] = "System.Long" OrElse _
                        [cType] = "System.Sort" OrElse _
                        [cType] = "System.Single" OrElse _
                        [cType] = "System.Boolean" Then
                ElseIf [cType] = "System.Date" OrElse _
                        [cType] = "System.DateTime" Then
                    ' A typed value a/b/c is rearranged to #b/a/c#, so day/month/year input
                    ' becomes the month/day/year date literal the filter expects.
                    cVal = "#" + Trim(GetWordNum(Trim(lookupORA.txtValue.Text), 2, "/"c)) + "/" + _
                                                    Trim(GetWordNum(Trim(lookupORA.txtValue.Text), 1, "/"c)) + "/" + _
                                                    Trim(GetWordNum(Trim(lookupORA.txtValue.Text), 3, "/"c)) + "#"
                End If

                ' Numeric and boolean values arrive here exactly as typed; any exception in this
                ' method is swallowed, so a bad value or a missing field selection shows no
                ' message.
                cFilter = cFld + " " + cOpr + " " + cVal
                Oracle.SetFilterTo(cFilter, lookupORA.dv)
            Catch ex As Exception
            End Try
        End Sub
    End Class
    Private Class ReturnButton
        Inherits Button
        Public Sub New()
            ' The caption is item 13 of the comma list stored under the MsgText registry key.
            Text = GetWordNum(Reg.GetRegistryKey("MsgText"), 13, ","c)
            ' Clicking this button closes the modal form with OK, which is the only result that
            ' makes Lookup return a row.
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Class
