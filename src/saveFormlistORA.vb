''' <summary>
''' Copies the fields of a directory-style form into a DataView row and mirrors the change to an
''' Oracle table. The constructor stores the connections, action, table, key field, original key,
''' view and row index in shared fields. SaveFormDir and dirDelete read only those shared fields, so
''' a constructor call must come first, and each new instance replaces the previous state.
''' SaveFormDir checks required fields, checks that the key is unique through Oracle.isValidCode,
''' and writes each tagged control into the row. It then stamps the row through SetDatetime and
''' inserts or updates the Oracle table.
''' </summary>
Public Class saveformlistORA
    ''' <summary>
    ''' Filled by sys.InitVar with message texts, which are looked up by keys such as "m_not_blank".
    ''' </summary>
    Public Shared oVar As Collection
    ''' <summary>
    ''' cAction "New" selects the append-and-insert path, and any other value selects update.
    ''' lUniKey is reset to True on each save and passed to the uniqueness check.
    ''' </summary>
    Public Shared lUniKey As Boolean, cAction As String, cFieldKey As String, cTableDir As String
    ''' <summary>
    ''' The key value before editing. It identifies the stored row in the update's WHERE clause even
    ''' when the user has changed the key.
    ''' </summary>
    Public Shared strOldCode As String
    Public Shared toConn As System.Data.SQLite.SQLiteConnection, toConnORA As OracleClient.OracleConnection
    Public Shared oDirDataview As DataView, oDirDatarowView As DataRowView, iCurrRow As Integer

    Public Sub New(ByVal toConn As System.Data.SQLite.SQLiteConnection, _
                   ByVal toConnORA As OracleClient.OracleConnection, _
                   ByVal cfieldkey As String, _
                   ByVal cTableDir As String, _
                   ByVal cAction As String, _
                   ByVal strOldCode As String, _
                   ByVal DirDataview As DataView, _
                   ByVal iCurrRow As Integer)

        oVar = New Collection
        sys.InitVar(toConn, oVar)
        saveformlistORA.toConn = toConn
        saveformlistORA.toConnORA = toConnORA
        saveformlistORA.cAction = cAction
        saveformlistORA.cTableDir = cTableDir
        saveformlistORA.cFieldKey = cfieldkey
        saveformlistORA.strOldCode = strOldCode
        saveformlistORA.oDirDataview = DirDataview
        saveformlistORA.iCurrRow = iCurrRow
        ' dirDelete reads oDirDatarowView, so deleting needs a row index of 0 or more here.
        If iCurrRow >= 0 Then
            saveformlistORA.oDirDatarowView = oDirDataview.Item(iCurrRow)
        Else
            saveformlistORA.oDirDatarowView = Nothing
        End If
    End Sub

    Public Shared Sub SaveFormDir(ByVal frmDir As Form, ByVal strKeyField As String)
        Dim oControl As Control, lSavedOK As Boolean = True
        lUniKey = True 'mac dinh la duy nhat

        'Kiem tra Not Blank field
        For Each oControl In frmDir.Controls
            Dim oCmb As ComboBox
            If InStr(LCase(oControl.GetType.ToString), "system.windows.forms.combobox") > 0 Then
                oCmb = oControl
                Dim key As String
                ' Reading SelectedValue throws when no item is selected. Clearing the text then
                ' makes the blank check below treat the combo as empty.
                Try
                    key = oCmb.SelectedValue.ToString.Trim
                Catch
                    oCmb.Text = "" ' sua loi ko SelectIndex duoc do ko load index tu file gd
                End Try
            End If

            ' A Tag containing "NB" marks a required field, and text equal to the empty-date mask
            ' also counts as blank. Only the first blank control is focused before the loop stops.
            If InStr(oControl.Tag, "NB") > 0 And (Trim(oControl.Text) = "" Or Trim(oControl.Text) = Trim(GetEmptyDate())) Then
                oControl.Focus()
                msg.Alert(oVar("m_not_blank"), 2)
                lSavedOK = False
                Exit For
            End If
        Next

        If lSavedOK Then
            ' Passes "New" when adding and the original key when editing, so the check can tell
            ' the two cases apart.
            If Not Oracle.isValidCode(toConnORA, Trim(strKeyField), _
                           cFieldKey, cTableDir, _
                           IIf(cAction = "New", "New", strOldCode), lUniKey) Then
                msg.Alert(oVar("m_dup_field"), 2)
                Exit Sub
            End If


            With frmDir
                If cAction = "New" Then
                    Oracle.AppendBlank(oDirDataview)
                    ' The appended row is taken as the last row of the view, and every later write
                    ' goes to that index.
                    iCurrRow = oDirDataview.Count - 1
                End If
            End With

            Dim oDirRowView As DataRowView = oDirDataview.Item(iCurrRow)
            With oDirRowView 'saveFormDir
                For Each oControl In frmDir.Controls
                    ' A Tag containing "FL" marks a checkbox stored as 1 or 0. The column name is
                    ' the control name without its first three characters, so "chkActive" maps to
                    ' "Active".
                    If InStr(oControl.Tag, "FL") > 0 Then
                        Dim oCheck As CheckBox = oControl
                        Dim vCode As Object = Right(oControl.Name, oControl.Name.Length - 3)
                        If oCheck.Checked Then
                            .Item(vCode) = 1
                        Else
                            .Item(vCode) = 0
                        End If
                    ElseIf Left(oControl.Tag, 1) = "F" Then
                        If InStr(LCase(oControl.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                            Dim oText As TextBox = oControl
                            Dim vCode
                            vCode = Right(oControl.Name, oControl.Name.Length - 3)
                            Dim [cType] As String
                            [cType] = Mid(oControl.Tag, 2, 1)
                            If [cType] = "C" Then
                                .Item(vCode) = oControl.Text
                            ElseIf [cType] = "T" Then
                                .Item(vCode) = oControl.Text
                            ElseIf [cType] = "N" Then
                                ' Spaces are removed before Val, so "1 250" becomes 1250, and text
                                ' that is not numeric becomes 0.
                                .Item(vCode) = Val(Replace(oControl.Text, " ", ""))
                            ElseIf [cType] = "D" Then
                                ' The empty-date mask is stored as DBNull rather than being
                                ' parsed.
                                If oControl.Text = GetEmptyDate() Then
                                    .Item(vCode) = DBNull.Value
                                Else
                                    .Item(vCode) = CDate(Replace(oControl.Text, " ", ""))
                                End If
                            Else
                                .Item(vCode) = oControl.Text
                            End If
                        Else
                            Dim oCmb As ComboBox = oControl
                            ' A combo stores its SelectedValue, not the shown text; none selected
                            ' stores "".
                            Dim vKey As String = If(oCmb.SelectedValue, "").ToString.Trim
                            Dim vCode As Object, [cType] As String
                            vCode = Right(oControl.Name, oControl.Name.Length - 3)
                            [cType] = Mid(oControl.Tag, 2, 1)
                            If [cType] = "C" Then
                                .Item(vCode) = vKey
                            ElseIf [cType] = "T" Then
                                .Item(vCode) = vKey

                            ElseIf [cType] = "N" Then
                                .Item(vCode) = Val(Replace(vKey, " ", ""))

                            ElseIf [cType] = "D" Then
                                If vKey = GetEmptyDate() Then
                                    .Item(vCode) = DBNull.Value
                                Else
                                    .Item(vCode) = CDate(Replace(vKey, " ", ""))
                                End If
                            Else
                                .Item(vCode) = vKey

                            End If
                        End If
                    End If
                Next
                'Lay ra Datetime, User_id
                Try
                    ' Failures are swallowed, so the save goes ahead even if the timestamps are
                    ' not set.
                    SetDatetime(toConn, oDirRowView, cAction)
                Catch
                End Try

                'hien thi ket qua thay doi
                oDirDataview.Item(iCurrRow).EndEdit()

                Dim vDR As DataRow = .Row
                'Insert vao file master
                If cAction = "New" Then
                    ORAInsert(toConnORA, cTableDir, vDR)

                Else 'Thay doi thong tin
                    ' Single quotes are doubled for the SQL literal, so O'Neil becomes 'O''Neil'.
                    ORAUpdate(toConnORA, cTableDir, vDR, cFieldKey & " = '" & Replace(Trim(strOldCode), "'", "''") & "'")
                End If

            End With

            ' The form closes only after a save; a blank field or a duplicate key leaves it open.
            frmDir.Close()
        End If
    End Sub

    Public Shared Sub dirDelete()
        ' Deletes only when the confirmation returns 1.
        If msg.Question(oVar("m_sure_del"), 1) = 1 Then
            ' The filter is built before Delete because a deleted DataRow's values can no longer
            ' be read the normal way.
            Dim filter As Object = cFieldKey + " = " + ConvertQMC2ORA(oDirDatarowView.Item(cFieldKey))
            oDirDataview.Item(iCurrRow).Delete()
            ORADelete(toConnORA, cTableDir, filter)

        End If
    End Sub

    Public Shared Sub SetDatetime(ByVal cn As System.Data.SQLite.SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
        Dim ds As New DataSet
        ' Asks SQLite for the local time as text, in the form "YYYY-MM-DD HH:MM:SS".
        Dim sql As String = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
        SQLRetrieve(cn, sql, "serverdate", ds)
        Dim dts As String = ds.Tables("serverdate").Rows(0).Item("dts")
        ds = Nothing
        '-- Check Register
        Dim user_id As Integer = Reg.GetRegistryKey("CurrUserID")

        ' New rows get both the creation fields (suffix 0) and the modification fields (suffix 2).
        ' Edits refresh only the suffix-2 fields.
        If cAction = "New" Then 'cap nhat Datetime0, and User_id0
            oDataRowView.Item("Datetime0") = dts
            oDataRowView.Item("Datetime2") = dts
            oDataRowView.Item("User_id0") = user_id
            oDataRowView.Item("User_id2") = user_id
        Else
            oDataRowView.Item("Datetime2") = dts
            oDataRowView.Item("User_id2") = user_id
        End If
    End Sub
End Class
