' Saves or deletes one record of a directory table that is edited on a WinForms form, steered by
' each control's Tag and Name. The constructor keeps the connections, table names, key list,
' action and bound DataView in shared fields and records the selected row's old key. SaveFormDir
' and dirDelete read only those shared fields, so the constructor has to run first. A save checks
' required fields and key uniqueness, copies control values into the DataView row, stamps audit
' columns through SetDatetime, then inserts or updates in the database and closes the form.
Imports System
Imports System.Data
Imports System.Data.SQLite
Imports System.Windows.forms


Public Class saveformlist

    ''' <summary>
    ''' Message table handed to sys.InitVar with the system connection; entries are looked up by
    ''' key, such as "m_not_blank", "m_dup_field" and "m_sure_del".
    ''' </summary>
    Public Shared oVar As Collection
    Public Shared lUniKey As Boolean
    ''' <summary>
    ''' Exactly "New" means insert; any other value makes the save an update of row iCurrRow.
    ''' </summary>
    Public Shared cAction As String
    ''' <summary>
    ''' cFieldKey is a comma-separated list of key column names. When cBaseTableDir is not blank, it
    ''' replaces cTableDir as the table that is checked and written.
    ''' </summary>
    Public Shared cFieldKey As String, cTableDir As String, cBaseTableDir As String, strOldCode As String, sysConn As SQLiteConnection, appConn As SQLiteConnection
    ''' <summary>
    ''' iCurrRow is the edited row's index in oDirDataview; a negative value means no row was
    ''' selected.
    ''' </summary>
    Public Shared oDirDataview As DataView, oDirDatarowView As DataRowView, iCurrRow As Integer

    Public Sub New(ByVal sysConn As SQLiteConnection, _
                        ByVal appConn As SQLiteConnection, _
                        ByVal cfieldkey As String, _
                        ByVal cTableDir As String, _
                        ByVal cBaseTableDir As String, _
                        ByVal cAction As String, _
                        ByVal DirDataview As DataView, _
                        ByVal iCurrRow As Integer)

        oVar = New Collection
        sys.InitVar(sysConn, oVar)
        saveformlist.sysConn = sysConn
        saveformlist.appConn = appConn
        saveformlist.cAction = cAction
        saveformlist.cTableDir = cTableDir
        saveformlist.cBaseTableDir = cBaseTableDir
        saveformlist.cFieldKey = cfieldkey
        oDirDataview = DirDataview
        saveformlist.iCurrRow = iCurrRow
        ' Example: with cFieldKey "A, B", strOldCode becomes the converted A value, then ", ",
        ' then the converted B value.
        If iCurrRow >= 0 Then
            oDirDatarowView = oDirDataview.Item(iCurrRow)
            '- Xet khóa cũ (Nếu Key 1 thành phần thì cần sửa)
            Dim cField As String
            ' strOldCode joins the converted values of every key field with ", ", in the order
            ' they appear in cFieldKey. isValidCode receives it on edits, so the record's own key
            ' is not reported as a duplicate, and the update finds the record by it.
            cField = fox.GetWordNum(saveformlist.cFieldKey, 1, ",")
            strOldCode = sqlite.ConvertVS2SQLType(oDirDatarowView.Item(cField), "") '- Trường hợp Sửa
            For i As Integer = 2 To fox.GetWordCount(saveformlist.cFieldKey, ",")
                cField = Trim(fox.GetWordNum(saveformlist.cFieldKey, i, ","))
                strOldCode = strOldCode + ", " + sqlite.ConvertVS2SQLType(oDirDatarowView.Item(cField), "")
            Next
        Else
            ' A new record has no source row and an empty old key.
            oDirDatarowView = Nothing
            strOldCode = ""
        End If
    End Sub


    Shared Sub SaveFormDir(ByVal frmDir As Form, ByVal strKeyField As String)
        Dim ctl As Control, lOK As Boolean = True

        ' Reset on every call, so each save runs the uniqueness check afresh.
        lUniKey = True '- Lam lại để lặp lại kiểm tra lần thứ 2

        ' A combo box with no SelectedValue throws on ToString. The Catch blanks its text so the
        ' required-field test below treats it as empty.
        For Each ctl In frmDir.Controls
            If InStr(LCase(ctl.GetType.ToString), "system.windows.forms.combobox") > 0 Then
                Dim oCmb As ComboBox
                Dim TValue As String
                oCmb = CType(ctl, System.Windows.Forms.ComboBox)
                Try
                    TValue = oCmb.SelectedValue.ToString.Trim()
                Catch
                    oCmb.Text = ""
                End Try

            End If
            ' A Tag containing "NB" marks a required field; blank text, or text equal to the
            ' empty-date mask, fails. The save stops at the first such control and leaves the form
            ' open with that control focused.
            If InStr(ctl.Tag, "NB") > 0 And (Trim(ctl.Text) = "" Or Trim(ctl.Text) = Trim(fox.GetEmptyDate)) Then
                ctl.Focus()
                msg.Alert(oVar.Item("m_not_blank"), 2)
                lOK = False
                Exit Sub
            End If
        Next

        If lOK Then
            '- Kiem tra trung khoa
            If Not Dirlib.DirLib.isValidCode(appConn, Trim(strKeyField), cFieldKey, IIf(Len(cBaseTableDir.Trim()) = 0, cTableDir, cBaseTableDir), IIf(cAction = "New", "New", strOldCode), lUniKey) Then
                msg.Alert(oVar.Item("m_dup_field"), 2)
                Exit Sub
            End If

            Dim dr As DataRow, dv As DataRowView
            With frmDir

                ' A blank row is appended and becomes the edited row; for example, 10 rows become
                ' 11 and iCurrRow becomes 10.
                If cAction = "New" Then
                    '-- Nạp bản ghi mới
                    sqlite.AppendBlank(oDirDataview)
                    iCurrRow = oDirDataview.Count - 1
                End If
            End With

            dv = oDirDataview(iCurrRow)
            For Each ctl In frmDir.Controls
                ' Tags are tested in this order: "FL" anywhere, then "RF" anywhere, then a leading
                ' "F" followed by a type letter. The column name is the control name minus its
                ' first three characters, so "txtMa_kh" writes column "Ma_kh".
                If InStr(ctl.Tag, "FL") > 0 Then ' Kiem tra FLAG
                    ' Any FL control that is not a radio button is treated as a CheckBox; both
                    ' kinds store 1 when checked and 0 otherwise.
                    If InStr(LCase(ctl.GetType.ToString), "system.windows.forms.radiobutton") <= 0 Then
                        Dim Chk As CheckBox
                        Chk = CType(ctl, System.Windows.Forms.CheckBox)
                        Dim fieldname As Object
                        fieldname = Microsoft.VisualBasic.Right(ctl.Name, ctl.Name.Length - 3)

                        If Chk.Checked Then
                            dv(fieldname) = (1)
                        Else
                            dv(fieldname) = (0)
                        End If
                    Else
                        Dim optbtn As RadioButton
                        optbtn = CType(ctl, System.Windows.Forms.RadioButton)
                        Dim fieldname As Object
                        fieldname = Microsoft.VisualBasic.Right(ctl.Name, ctl.Name.Length - 3)

                        If optbtn.Checked Then
                            dv(fieldname) = (1)
                        Else
                            dv(fieldname) = (0)
                        End If
                    End If
                ElseIf InStr(ctl.Tag, "RF") > 0 Then  'Kiem tra READONLY
                    Dim strFieldName
                    strFieldName = Microsoft.VisualBasic.Right(ctl.Name, ctl.Name.Length - 3)
                    dv(strFieldName) = ctl.Text
                ElseIf Left(ctl.Tag, 1) = "F" Then
                    If InStr(LCase(ctl.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                        ' tru combo box ra (board with text)
                        Dim txt As TextBox
                        Dim fieldname As Object
                        Dim fieldtype As String
                        txt = CType(ctl, System.Windows.Forms.TextBox)
                        fieldname = Microsoft.VisualBasic.Right(ctl.Name, ctl.Name.Length - 3)
                        ' The type letter is the Tag's second character. N and D are converted; C,
                        ' T and any other letter store the text unchanged.
                        fieldtype = Mid(ctl.Tag, 2, 1)
                        If fieldtype = "C" Then
                            dv(fieldname) = (ctl.Text)
                        ElseIf fieldtype = "T" Then
                            dv(fieldname) = (ctl.Text)
                        ElseIf fieldtype = "N" Then
                            ' Spaces are removed before Val, so "1 250.5" stores 1250.5. Val stops
                            ' at the first non-numeric character, so "12abc" stores 12.
                            dv(fieldname) = (Val(Replace(ctl.Text, " ", "")))
                        ElseIf fieldtype = "D" Then
                            ' Text equal to the empty-date mask stores DBNull rather than a date;
                            ' other text is passed to CDate after its spaces are removed.
                            If ctl.Text = fox.GetEmptyDate Then
                                dv(fieldname) = DBNull.Value
                            Else
                                dv(fieldname) = (CDate(Replace(ctl.Text, " ", "")))
                            End If
                        Else
                            dv(fieldname) = (ctl.Text)
                        End If
                    Else
                        Dim fieldname As Object
                        Dim fieldtype As String
                        Dim strValue As String
                        Dim ControlCombo As ComboBox = CType(ctl, System.Windows.Forms.ComboBox)
                        ' For combo boxes the bound SelectedValue is stored, not the displayed
                        ' text; none selected stores "".
                        strValue = If(ControlCombo.SelectedValue, "").ToString().Trim()
                        fieldname = Microsoft.VisualBasic.Right(ctl.Name, ctl.Name.Length - 3)
                        fieldtype = Mid(ctl.Tag, 2, 1)
                        If fieldtype = "C" Then
                            dv(fieldname) = (strValue)
                        ElseIf fieldtype = "T" Then
                            dv(fieldname) = (strValue)
                        ElseIf fieldtype = "N" Then
                            dv(fieldname) = (Val(Replace(strValue, " ", "")))
                        ElseIf fieldtype = "D" Then
                            If strValue = fox.GetEmptyDate Then
                                dv(fieldname) = DBNull.Value
                            Else
                                dv(fieldname) = (CDate(Replace(strValue, " ", "")))
                            End If
                        Else
                            dv(fieldname) = (strValue)
                        End If
                    End If
                End If
            Next
            Try
                ' Any failure here is ignored, so the record is still saved without its audit
                ' stamps.
                SetDatetime(appConn, dv, cAction)
            Catch
            End Try
            ' Commits the pending edit on the row view before its DataRow is handed to the insert
            ' or update.
            oDirDataview(iCurrRow).EndEdit()
            dr = dv.Row
            If cAction = "New" Then
                '-- Nạp bản ghi mới
                If Len(cBaseTableDir.Trim()) = 0 Then
                    sqlite.SQLInsert(appConn, cTableDir, dr)
                Else
                    sqlite.SQLInsert(appConn, cBaseTableDir, dr)
                End If
            Else
                '-- Sua bản ghi 
                Dim strcondition As String = "1=1"
                Dim i As Integer
                For i = 1 To fox.GetWordCount(cFieldKey, ",")
                    Dim cField As String
                    cField = Trim(fox.GetWordNum(cFieldKey, i, ","))
                    strcondition = strcondition + " AND " & cField & " = " & Trim(fox.GetWordNum(strOldCode, i, ","))
                Next
                If Len(cBaseTableDir.Trim()) = 0 Then
                    sqlite.SQLUpdate(appConn, cTableDir, dr, strcondition)
                Else
                    sqlite.SQLUpdate(appConn, cBaseTableDir, dr, strcondition)
                End If

            End If

            dv = Nothing
            ' Reached only after the database write; every validation failure exits earlier and
            ' leaves the form open.
            frmDir.Close()
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row the constructor selected, after the user confirms (a reply of 1). The key
    ''' condition uses that row's current values, and the DataView row is removed only if the
    ''' database delete does not throw. On failure, an alert is shown and the view is left
    ''' unchanged.
    ''' </summary>
    Shared Sub dirDelete()
        If msg.Question(oVar.Item("m_sure_del"), 1) = 1 Then
            Dim i As Integer
            Dim strcondition As String = "1=1"
            For i = 1 To fox.GetWordCount(cFieldKey, ",")
                Dim cField As String
                cField = Trim(fox.GetWordNum(cFieldKey, i, ","))
                strcondition = strcondition + " AND " & cField & " = " & sqlite.ConvertVS2SQLType(oDirDatarowView.Item(cField), "")
            Next
            Try
                If Len(cBaseTableDir.Trim()) = 0 Then
                    sqlite.SQLDelete(appConn, cTableDir, strcondition)
                Else
                    sqlite.SQLDelete(appConn, cBaseTableDir, strcondition)
                End If

                oDirDataview(iCurrRow).Delete()
            Catch
                msg.Alert("Đã có phát sinh không xóa được", typeMSG.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fills the audit columns from the database clock and the registry's current user. New records
    ''' get both the creation pair (Datetime0, User_id0) and the last-change pair (Datetime2,
    ''' User_id2); edits get only the last-change pair.
    ''' </summary>
    Shared Sub SetDatetime(ByVal cn As SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
        '-- Thiết lập ngày tháng và người nhập
        Dim cSQL As String
        Dim dtmDatetime As DateTime
        Dim oDs As New DataSet


        ' The timestamp comes from a database query: SQLite's local time.
        cSQL = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
        sqlite.SQLRetrieve(cn, cSQL, "serverdate", oDs)
        ' The query returns a single row; its "dts" value is assigned directly to the DateTime.
        dtmDatetime = oDs.Tables("serverdate").Rows(0).Item("dts")
        oDs = Nothing

        Dim strUserID As String
        strUserID = Reg.GetRegistryKey("CurrUserID")
        If cAction = "New" Then
            oDataRowView.Item("Datetime0") = (dtmDatetime)
            oDataRowView.Item("Datetime2") = (dtmDatetime)
            oDataRowView.Item("User_id0") = (strUserID)
            oDataRowView.Item("User_id2") = (strUserID)
        Else                    '- Cập nhật 
            oDataRowView.Item("Datetime2") = (dtmDatetime)
            oDataRowView.Item("User_id2") = (strUserID)
        End If
    End Sub

End Class
