''' <summary>
''' Saves a data-entry form into an Oracle table and adds type-ahead search to read-only grids. The
''' saveformVCORA constructor puts its connections, table and key names, action, old key and target
''' DataView into Shared fields, so SaveFormVoucher, called afterwards, works on the latest
''' instance's settings. SaveFormVoucher checks required controls and key uniqueness, appends a
''' blank row for "New", copies control values into the row by tag code, stamps audit columns
''' through SetDatetime, then inserts or updates in Oracle and closes the form. searchkey and
''' searchkeyORA hold identical code that moves a grid's selection to the first row matching the
''' letters typed.
''' </summary>
Public Class saveformVCORA
    ''' <summary>
    ''' Passed with the SQLite connection to sys.InitVar, then read here by message keys such as
    ''' "m_not_blank" and "m_dup_recid".
    ''' </summary>
    Public Shared oVar As Collection
    ''' <summary>
    ''' Reset to True at the start of every save before being passed to Oracle.isValidCode.
    ''' </summary>
    Public Shared lUniKey As Boolean
    ''' <summary>
    ''' cAction "New" selects an insert; any other value updates the row whose key column equals
    ''' strOldCode.
    ''' </summary>
    Public Shared cAction, cFieldKey, cTableDir,strOldCode As String
    Public Shared toConn As System.Data.SQLite.SQLiteConnection
    Public Shared toConnORA As System.Data.OracleClient.OracleConnection
    Public Shared oDirDataview As DataView
    Public Shared oDirDatarowView As DataRowView
    ''' <summary>
    ''' Index in oDirDataview of the row being edited; negative means none, and a "New" save
    ''' replaces it with the appended row's index.
    ''' </summary>
    Public Shared iCurrRow As Integer
    ''' <summary>
    ''' All state goes to Shared fields, so a second instance overwrites the first for every caller;
    ''' oVar is rebuilt on each construction.
    ''' </summary>
    Public Sub New(ByVal toConn As System.Data.SQLite.SQLiteConnection, ByVal toConnORA As System.Data.OracleClient.OracleConnection, ByVal cfieldkey As String, ByVal cTableDir As String, ByVal cAction As String, ByVal strOldCode As String, ByVal DirDataview As DataView, ByVal iCurrRow As Integer)
        oVar = New Collection
        sys.InitVar(toConn, oVar)
        saveformVCORA.toConn = toConn
        saveformVCORA.toConnORA = toConnORA
        saveformVCORA.cAction = cAction
        saveformVCORA.cTableDir = cTableDir
        saveformVCORA.cFieldKey = cfieldkey
        saveformVCORA.strOldCode = strOldCode
        odirDataview = DirDataview
        saveformVCORA.iCurrRow = iCurrRow
        ' A negative index leaves the row view Nothing, because Item cannot take a negative
        ' position.
        If iCurrRow >= 0 Then
            oDirDatarowView = odirDataview.Item(iCurrRow)
        Else
            oDirDatarowView = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Only the form's top-level Controls are scanned. On a blank required field or a duplicate key
    ''' it returns early and the form stays open; strKeyField is the key value written into
    ''' cFieldKey.
    ''' </summary>
    Shared Sub SaveFormVoucher(ByVal frmDir As System.Windows.Forms.Form, ByVal strKeyField As String)
        Dim VControl As Control, lValidFrm As Boolean = True
        Dim vCmb As System.Windows.Forms.ComboBox
        Dim strTmp As String
        Dim VCkb As CheckBox
        Dim VTxt As TextBox
        Dim Vdr As DataRow
        lUniKey = True
        For Each VControl In frmDir.Controls
            ' A combo with no SelectedValue throws on ToString, and the Catch clears its text, so
            ' the NB check below treats it as blank.
            If InStr(LCase(VControl.GetType.ToString), "system.windows.forms.combobox") > 0 Then
                vCmb = VControl
                Try
                    strTmp = vCmb.SelectedValue.ToString.Trim

                Catch
                    vCmb.Text = ""
                Finally
                End Try
            End If
            ' A Tag containing "NB" marks a required control; text equal to the empty-date mask
            ' also counts as blank. Only the first such control is focused and reported.
            If InStr(VControl.Tag, "NB") > 0 And (Trim(VControl.Text) = "" Or Trim(VControl.Text) = Trim(fox.GetEmptyDate)) Then
                VControl.Focus()
                msg.Alert(oVar("m_not_blank"), 2)
                lValidFrm = False
                Exit Sub
            End If
        Next
        If lValidFrm Then
            ' The fifth argument is "New" for inserts and the previous key for edits.
            If Not Oracle.isValidCode(toConnORA, Trim(strKeyField), cFieldKey, cTableDir, IIf(cAction = "New", "New", strOldCode), lUniKey) Then
                msg.Alert(oVar("m_dup_recid"), 2)
                Exit Sub
            End If
            With frmDir
                If cAction = "New" Then
                    Oracle.AppendBlank(odirDataview)
                    ' The appended row's index is taken as Count - 1, the last position in the
                    ' view.
                    iCurrRow = odirDataview.Count - 1
                End If
            End With
            oDirDatarowView = odirDataview.Item(iCurrRow)
            ' Values go through the DataRowView and stay pending until EndEdit below.
            With odirDataview.Item(iCurrRow)
                Dim cField As Object, nType As String
                For Each VControl In frmDir.Controls
                    ' A Tag containing "FL" is cast to CheckBox; checked stores 1, unchecked 0.
                    ' The column name is the control name minus its first three characters, e.g.
                    ' "chkActive" gives "Active".
                    If InStr(VControl.Tag, "FL") > 0 Then
                        VCkb = VControl
                        cField = Microsoft.VisualBasic.Right(VControl.Name, VControl.Name.Length - 3)
                        If VCkb.Checked = True Then
                            .Item(cField) = 1
                        Else
                            .Item(cField) = 0
                        End If
                    ElseIf Left(VControl.Tag, 1) = "F" Then
                        ' FL tags also start with F, but check boxes took the branch above; the
                        ' second tag character selects the conversion: C or T as text, N numeric,
                        ' D date, anything else as text.
                        If InStr(LCase(VControl.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                            VTxt = VControl
                            cField = Microsoft.VisualBasic.Right(VControl.Name, VControl.Name.Length - 3)
                            nType = Mid(VControl.Tag, 2, 1)
                            If nType = "C" Then
                                .Item(cField) = VControl.Text
                            ElseIf nType = "T" Then
                                .Item(cField) = VControl.Text
                            ElseIf nType = "N" Then
                                ' Spaces are removed before Val, so "1 250.50" stores 1250.5; Val
                                ' stops at the first non-numeric character, so "12abc" stores 12.
                                .Item(cField) = Val(Replace(VControl.Text, " ", ""))
                            ElseIf nType = "D" Then
                                ' The empty-date mask becomes DBNull; any other text goes through
                                ' CDate after spaces are removed.
                                If VControl.Text = fox.GetEmptyDate Then
                                    .Item(cField) = DBNull.Value
                                Else
                                    .Item(cField) = CDate(Replace(VControl.Text, " ", ""))
                                End If
                            Else
                                .Item(cField) = VControl.Text
                            End If
                        Else
                            vCmb = VControl
                            ' Combos store their SelectedValue, not the displayed text; none
                            ' selected stores "".
                            strTmp = If(vCmb.SelectedValue, "").ToString.Trim
                            cField = Microsoft.VisualBasic.Right(VControl.Name, VControl.Name.Length - 3)
                            nType = Mid(VControl.Tag, 2, 1)
                            If nType = "C" Then
                                .Item(cField) = strTmp
                            ElseIf nType = "T" Then
                                .Item(cField) = strTmp
                            ElseIf nType = "N" Then
                                ' Same conversions as for text boxes, applied to the combo's
                                ' trimmed SelectedValue.
                                .Item(cField) = Val(Replace(strTmp, " ", ""))
                            ElseIf nType = "D" Then
                                If strTmp = fox.GetEmptyDate Then
                                    .Item(cField) = DBNull.Value
                                Else
                                    .Item(cField) = CDate(Replace(strTmp, " ", ""))
                                End If
                            Else
                                .Item(cField) = strTmp
                            End If
                        End If

                    End If
                Next
                ' Errors while stamping audit columns are swallowed, so the save continues without
                ' them.
                Try
                    SetDatetime(toConn, oDirDatarowView, cAction)
                Catch
                Finally
                End Try

                ' Edits are committed before the underlying DataRow is read and sent to Oracle.
                odirDataview(iCurrRow).EndEdit()
                Vdr = .Row
                ' The key column is set on the row itself, after EndEdit, from the value passed by
                ' the caller.
                Vdr.Item(cFieldKey) = strKeyField
                If cAction = "New" Then
                    Oracle.ORAInsert(toConnORA, cTableDir, Vdr)
                Else
                    ' The update matches the old key with single quotes doubled, so O'Neil becomes
                    ' 'O''Neil' in the condition.
                    Oracle.ORAUpdate(toConnORA, cTableDir, Vdr, cFieldKey & " = '" & Replace(Trim(strOldCode), "'", "''") & "'")
                End If
            End With
            ' The form closes only when the whole save path has run.
            frmDir.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reads the current local time from SQLite and the user id from the registry value
    ''' "CurrUserID". "New" sets creation and change columns (Datetime0, User_id0, Datetime2,
    ''' User_id2); any other action sets only Datetime2 and User_id2. A missing column throws to the
    ''' caller.
    ''' </summary>
    Shared Sub SetDatetime(ByVal cn As System.Data.SQLite.SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
        Dim oDataSet As New DataSet
        ' strftime('%s','now') gives Unix seconds, which 'unixepoch','localtime' turns back into
        ' local "YYYY-MM-DD HH:MM:SS" text.
        Dim cSQL As String = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
        Dim dts As String
        sqlite.SQLRetrieve(cn, cSQL, "serverdate", oDataSet)
        dts = oDataSet.Tables("serverdate").Rows(0).Item("dts")
        oDataSet = Nothing
        Dim nUser As Integer = Reg.GetRegistryKey("CurrUserID")
        If cAction = "New" Then
            With oDataRowView
                .Item("Datetime0") = dts
                .Item("Datetime2") = dts
                .Item("User_id0") = nUser
                .Item("User_id2") = nUser
            End With
        Else
            With oDataRowView
                .Item("Datetime2") = dts
                .Item("User_id2") = nUser
            End With
        End If
    End Sub
End Class

''' <summary>
''' Attaches type-ahead search to a DataGrid: keystrokes build a prefix looked up in the DataView's
''' sort column.
''' </summary>
Public Class searchkey
    Private dvSearch As DataView
    Private grdSearch As DataGrid
    Private isSearching As Boolean
    Private nFirstKeyDown As Integer
    Private nLastKeyDown As Integer
    Private nSearchTime As Integer
    Private strTextSearch As String

    ''' <summary>
    ''' Only read-only grids are wired. Column styles of the first table style are walked until an
    ''' index throws, and every text-box column's editor gets the KeyPress handler.
    ''' </summary>
    Public Sub New(ByVal lcDatagrid As DataGrid, ByVal lcdvSearch As DataView)
        grdSearch = lcDatagrid
        dvSearch = lcdvSearch
        If lcDatagrid.ReadOnly Then
            Dim i As Integer = -1
            Do While True
                Try
                    i = i + 1
                    If InStr(lcDatagrid.TableStyles(0).GridColumnStyles(i).GetType.ToString.ToLower, "DataGridTextBoxColumn".ToLower) > 0 Then
                        Dim txtControl As System.Windows.Forms.DataGridTextBoxColumn
                        txtControl = lcDatagrid.TableStyles(0).GridColumnStyles(i)
                        AddHandler txtControl.TextBox.KeyPress, AddressOf Me.txtSearch_KeyPress
                    End If
                Catch e As Exception
                    Exit Do
                End Try
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Uses the view's Sort as the search column; a bracketed name such as "[Name] ASC" yields
    ''' "Name". It returns the first row whose leading characters, uppercased, are at or above the
    ''' search text: with ADAMS, BAKER, BROWN and "BR", rows 0 and 1 sort lower, so row 2 is
    ''' returned.
    ''' </summary>
    Private Function SearchInDv(ByVal cSearchedString As String, ByVal dvSearch As DataView) As Integer
        Dim nRow, nPos As Integer
        Dim cFieldSearchName As String = dvSearch.Sort


        If Trim(cFieldSearchName) = "" Then
            ' With no sort order there is no column to search, so the current row is kept.
            Return grdSearch.CurrentRowIndex
        End If
        If cFieldSearchName.IndexOf("[") >= 0 Then
            cFieldSearchName = Trim(cFieldSearchName.Substring(cFieldSearchName.IndexOf("[") + 1, cFieldSearchName.IndexOf("]") - cFieldSearchName.IndexOf("[") - 1))
        End If
        nRow = 0

        Do While nRow < dvSearch.Count
            If Microsoft.VisualBasic.Left(dvSearch(nRow).Item(cFieldSearchName), Trim(cSearchedString).Length).ToUpper >= Trim(cSearchedString).ToUpper Then
                Return nRow
            End If
            nRow = nRow + 1
        Loop

        ' When no row reaches the prefix, nPos, which is 0 here, puts the selection on the first
        ' row.
        Return nPos

    End Function


    ''' <summary>
    ''' Acts only for read-only text boxes. An empty box clears the prefix and timing; 0 in
    ''' nFirstKeyDown means no key seen yet.
    ''' </summary>
    Private Sub txtSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try
            If Not sender.ReadOnly Then
                Exit Sub
            End If
            If Trim(CType(sender, System.Windows.Forms.TextBox).Text).Length = 0 Then

                strTextSearch = String.Empty

                nFirstKeyDown = 0
                nLastKeyDown = 0
            End If
            If Me.nFirstKeyDown = 0 Then
                nFirstKeyDown = Math.Round(TimeOfDay.TimeOfDay.TotalSeconds)
            End If
            nLastKeyDown = Math.Round(TimeOfDay.TimeOfDay.TotalSeconds)
            ' Times are whole seconds of the day, so a gap above 1 starts a new prefix with this
            ' key: keys at 10.2 s and 10.9 s round to 10 and 11 and extend the prefix, while a key
            ' at 13 s starts over.
            If nLastKeyDown - nFirstKeyDown > 1 Then
                Me.strTextSearch = e.KeyChar
                nFirstKeyDown = nLastKeyDown
                nLastKeyDown = 0
            ElseIf nLastKeyDown - nFirstKeyDown <= 1 Then
                strTextSearch = strTextSearch & e.KeyChar
                nFirstKeyDown = nLastKeyDown
            End If


            Dim nRowPos As Integer = SearchInDv(strTextSearch.ToUpper, dvSearch)
            If nRowPos < 0 Then
                Exit Sub
            End If
            ' The old row is unselected before the current row moves, so only the match stays
            ' highlighted.
            grdSearch.UnSelect(grdSearch.CurrentRowIndex)


            grdSearch.CurrentRowIndex = nRowPos
            grdSearch.Select(nRowPos)

            grdSearch.Refresh()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


End Class
''' <summary>
''' Same type-ahead search as searchkey, line for line.
''' </summary>
Public Class searchkeyORA
    Private dvSearch As DataView
    Private grdSearch As DataGrid
    Private isSearching As Boolean
    Private nFirstKeyDown As Integer
    Private nLastKeyDown As Integer
    Private nSearchTime As Integer
    Private strTextSearch As String

    ''' <summary>
    ''' Wires KeyPress on each text-box column of a read-only grid, stopping at the first failing
    ''' column index.
    ''' </summary>
    Public Sub New(ByVal lcDatagrid As DataGrid, ByVal lcdvSearch As DataView)
        grdSearch = lcDatagrid
        dvSearch = lcdvSearch
        If lcDatagrid.ReadOnly Then
            Dim i As Integer = -1
            Do While True
                Try
                    i = i + 1
                    If InStr(lcDatagrid.TableStyles(0).GridColumnStyles(i).GetType.ToString.ToLower, "DataGridTextBoxColumn".ToLower) > 0 Then
                        Dim txtControl As System.Windows.Forms.DataGridTextBoxColumn
                        txtControl = lcDatagrid.TableStyles(0).GridColumnStyles(i)
                        AddHandler txtControl.TextBox.KeyPress, AddressOf Me.txtSearch_KeyPress
                    End If
                Catch e As Exception
                    Exit Do
                End Try
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Same prefix lookup on the sort column as searchkey; no sort order keeps the current row.
    ''' </summary>
    Private Function SearchInDv(ByVal cSearchedString As String, ByVal dvSearch As DataView) As Integer
        Dim nRow, nPos As Integer
        Dim cFieldSearchName As String = dvSearch.Sort

        If Trim(cFieldSearchName) = "" Then
            Return grdSearch.CurrentRowIndex
        End If
        If cFieldSearchName.IndexOf("[") >= 0 Then
            cFieldSearchName = Trim(cFieldSearchName.Substring(cFieldSearchName.IndexOf("[") + 1, cFieldSearchName.IndexOf("]") - cFieldSearchName.IndexOf("[") - 1))
        End If
        nRow = 0

        Do While nRow < dvSearch.Count
            If Microsoft.VisualBasic.Left(dvSearch(nRow).Item(cFieldSearchName), Trim(cSearchedString).Length).ToUpper >= Trim(cSearchedString).ToUpper Then
                Return nRow
            End If
            nRow = nRow + 1
        Loop

        Return nPos

    End Function


    ''' <summary>
    ''' Keys typed within about a second extend the prefix; a longer pause restarts it.
    ''' </summary>
    Private Sub txtSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try
            If Not sender.ReadOnly Then
                Exit Sub
            End If
            If Trim(CType(sender, System.Windows.Forms.TextBox).Text).Length = 0 Then

                strTextSearch = String.Empty

                nFirstKeyDown = 0
                nLastKeyDown = 0
            End If
            If Me.nFirstKeyDown = 0 Then
                nFirstKeyDown = Math.Round(TimeOfDay.TimeOfDay.TotalSeconds)
            End If
            nLastKeyDown = Math.Round(TimeOfDay.TimeOfDay.TotalSeconds)
            If nLastKeyDown - nFirstKeyDown > 1 Then
                Me.strTextSearch = e.KeyChar
                nFirstKeyDown = nLastKeyDown
                nLastKeyDown = 0
            ElseIf nLastKeyDown - nFirstKeyDown <= 1 Then
                strTextSearch = strTextSearch & e.KeyChar
                nFirstKeyDown = nLastKeyDown
            End If


            Dim nRowPos As Integer = SearchInDv(strTextSearch.ToUpper, dvSearch)
            If nRowPos < 0 Then
                Exit Sub
            End If
            ' The previous row is unselected, then the matched row becomes current and selected.
            grdSearch.UnSelect(grdSearch.CurrentRowIndex)


            grdSearch.CurrentRowIndex = nRowPos
            grdSearch.Select(nRowPos)

            grdSearch.Refresh()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


End Class
