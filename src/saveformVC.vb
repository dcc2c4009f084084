' Saves a voucher entered on a Windows form into SQLite tables: a header record built from the
' form's controls and a set of detail lines taken from a DataView. All state is held in shared
' fields that one of the two constructors fills, so a constructor must run before the matching
' shared save method. The header constructor also records the old key of the current row. The
' detail save reads that key when it deletes the old lines during an edit, so the header
' constructor for the same voucher must have run first.
Imports System.Windows

Public Class saveformVC
    ''' <summary>
    ''' Message texts loaded by sys.InitVar in the header constructor; the save reads the
    ''' "m_not_blank" and "m_dup_recid" entries from it.
    ''' </summary>
    Public Shared oVar As Collection
    ''' <summary>
    ''' Passed by reference to Dirlib.DirLib.isValidCode; SaveFormVoucher resets it to True before
    ''' each check.
    ''' </summary>
    Public Shared lUniKey As Boolean
    Public Shared cAction As String '= Edit; New
    ''' <summary>
    ''' cFieldKey may name several key columns separated by commas; later code splits it with
    ''' fox.GetWordNum and fox.GetWordCount.
    ''' </summary>
    Public Shared cFieldKey, cfieldkeysubdetail As String
    Public Shared cTableVoucher, cBaseTableVoucher As String
    Public Shared cTableDetailVoucher, cBaseTableDetailVoucher As String
    ''' <summary>
    ''' The key values of the row being edited, joined with ", " in the same order as the names in
    ''' cFieldKey.
    ''' </summary>
    Public Shared strOldCode As String
    Public Shared cVoucherID As String
    Public Shared sysConn As System.Data.SQLite.SQLiteConnection
    Public Shared appConn As System.Data.SQLite.SQLiteConnection
    Public Shared oVoucherDataview, oVoucherDetailDataview As DataView
    Public Shared oVoucherDatarowView As DataRowView
    ''' <summary>
    ''' Index in oVoucherDataview of the row being saved; a negative value means there is no
    ''' existing row.
    ''' </summary>
    Public Shared iCurrRow As Integer

    Public Sub New(ByVal sysConn As System.Data.SQLite.SQLiteConnection, ByVal appConn As System.Data.SQLite.SQLiteConnection,
                   ByVal cfieldkey As String, ByVal cfieldkeysubdetail As String, ByVal cVoucherID As String,
                   ByVal cTableDetailVoucher As String, ByVal cBaseTableDetailVoucher As String, ByVal cAction As String,
                   ByVal VoucherDataview As DataView)

        ' Sets only the detail fields; strOldCode, oVar and the header tables are left as an
        ' earlier header constructor set them.
        saveformVC.appConn = appConn
        saveformVC.cAction = cAction
        saveformVC.cFieldKey = cfieldkey
        saveformVC.cfieldkeysubdetail = cfieldkeysubdetail
        saveformVC.cVoucherID = cVoucherID
        saveformVC.cTableDetailVoucher = cTableDetailVoucher
        saveformVC.cBaseTableDetailVoucher = cBaseTableDetailVoucher
        saveformVC.oVoucherDetailDataview = VoucherDataview
    End Sub
    Public Sub New(ByVal sysConn As System.Data.SQLite.SQLiteConnection, ByVal appConn As System.Data.SQLite.SQLiteConnection,
                   ByVal cfieldkey As String, ByVal cTableVoucher As String, ByVal cBaseTableVoucher As String,
                   ByVal cAction As String, ByVal strOldCode As String, ByVal VoucherDataview As DataView,
                   ByVal iCurrRow As Integer)

        ' A new collection is built on every header construction, so the message texts come from
        ' the system connection passed here.
        saveformVC.oVar = New Collection
        sys.InitVar(sysConn, oVar)
        saveformVC.appConn = appConn
        saveformVC.cAction = cAction
        saveformVC.cTableVoucher = cTableVoucher
        saveformVC.cBaseTableVoucher = cBaseTableVoucher
        saveformVC.cFieldKey = cfieldkey
        saveformVC.strOldCode = strOldCode
        saveformVC.oVoucherDataview = VoucherDataview
        saveformVC.iCurrRow = iCurrRow
        ' When a row is given, its current key values replace the strOldCode argument. With
        ' cFieldKey "A, B" and row values x and y, strOldCode becomes "x, y" after each value
        ' passes through sqlite.ConvertVS2SQLType.
        If iCurrRow >= 0 Then

            oVoucherDatarowView = oVoucherDataview.Item(iCurrRow)

            Dim i As Integer
            Dim strcode As String = fox.GetWordNum(saveformVC.cFieldKey, 1, ","c)
            saveformVC.strOldCode = sqlite.ConvertVS2SQLType(oVoucherDatarowView.Item(strcode), "")
            For i = 2 To fox.GetWordCount(saveformVC.cFieldKey, ","c)
                strcode = Trim(fox.GetWordNum(saveformVC.cFieldKey, i, ","c))
                saveformVC.strOldCode = saveformVC.strOldCode & ", " & sqlite.ConvertVS2SQLType(oVoucherDatarowView.Item(strcode), "")
            Next i
        Else
            oVoucherDatarowView = Nothing
            saveformVC.strOldCode = ""
        End If
    End Sub

    Public Shared Sub SaveFormVoucherDetail()
        ' Ends any pending load on the detail table before its rows are read and written.
        oVoucherDetailDataview.Table.EndLoadData()

        'Xoa cac dong detail neu ton tai
        If cAction = "Edit" Then
            If Len(cBaseTableDetailVoucher.Trim) = 0 Then
                ' Removes every stored line for the voucher so the loop below can write the full
                ' set again; the condition uses strOldCode, which only the header constructor
                ' sets.
                sqlite.SQLDelete(appConn, cTableDetailVoucher, cFieldKey & " = " & Trim(strOldCode) & "")
            Else
                sqlite.SQLDelete(appConn, cBaseTableDetailVoucher, cFieldKey & " = " & Trim(strOldCode) & "")
            End If
        End If
        Dim m As Integer
        Dim mrow As DataRowView
        Dim mdr As DataRow

        Dim i As Integer = oVoucherDetailDataview.Count
        Try
            For m = 0 To i - 1
                mrow = oVoucherDetailDataview.Item(m)
                ' Numbers the lines from 1 with three-digit zero padding: m = 0 gives "001", m = 9
                ' gives "010", and m = 99 gives "100". Past 999 the number has four digits.
                mrow.Row.Item(cfieldkeysubdetail) = IIf(m < 9, "00" & (m + 1), IIf(m < 99, "0" & (m + 1), CStr(m + 1)))
                mrow.Row.Item(cFieldKey) = cVoucherID
                Try
                    ' Errors from the audit stamps are swallowed, so a line is still written when
                    ' its table lacks the Datetime0 and User_id columns.
                    SetDatetime(appConn, mrow, cAction)
                Catch
                End Try
                mdr = mrow.Row
                ' Both branches insert, because on an edit the old lines were already deleted
                ' above.
                If cAction = "New" Then
                    If Len(cBaseTableDetailVoucher.Trim) = 0 Then
                        sqlite.SQLInsert(appConn, cTableDetailVoucher, mdr)
                    Else
                        sqlite.SQLInsert(appConn, cBaseTableDetailVoucher, mdr)
                    End If
                Else
                    If Len(cBaseTableDetailVoucher.Trim) = 0 Then
                        sqlite.SQLInsert(appConn, cTableDetailVoucher, mdr)
                    Else
                        sqlite.SQLInsert(appConn, cBaseTableDetailVoucher, mdr)
                    End If
                End If
            Next m
        Catch ex As Exception
            ' A line that can't be written stops the save, and the user is told.
            msg.Alert(ex.Message, typeMSG.Critical)
        End Try
    End Sub
    Public Shared Sub SaveFormVoucher(ByVal frmVoucher As Form, ByVal strKeyField As String)
        Dim ctrl As Control
        Dim mok As Boolean = True
        lUniKey = True
        For Each ctrl In frmVoucher.Controls
            ' When a combo box's SelectedValue is Nothing, ToString throws and its Text is
            ' cleared, so the blank check below treats it as empty.
            If InStr(LCase(ctrl.GetType.ToString), "system.windows.forms.combobox") > 0 Then
                Dim mCBO As ComboBox = ctrl
                Dim lostrvalue As String
                Try
                    lostrvalue = mCBO.SelectedValue.ToString.Trim
                Catch
                    mCBO.Text = ""
                End Try
            End If
            ' A control whose Tag contains "NB" is required: empty text, or text equal to
            ' fox.GetEmptyDate, focuses it, shows the message, and stops the save before any row
            ' is touched.
            If InStr(ctrl.Tag, "NB") > 0 And _
               (Trim(ctrl.Text) = "" Or (Trim(ctrl.Text) = Trim(fox.GetEmptyDate))) Then
                ctrl.Focus()
                msg.Alert(oVar("m_not_blank"), 2)
                mok = False
                Exit For
            End If
        Next ctrl
        If mok Then
            ' A new voucher is checked with the literal "New" and an edit with its old key. When
            ' Dirlib.DirLib.isValidCode returns False, the duplicate-key message is shown and
            ' nothing is written.
            If Not Dirlib.DirLib.isValidCode(appConn, Trim(strKeyField), cFieldKey, cTableVoucher, IIf(cAction = "New", "New", strOldCode), lUniKey) Then
                msg.Alert(oVar("m_dup_recid"), 2)
                Exit Sub
            Else
                With frmVoucher
                    If cAction = "New" Then
                        ' A new voucher gets a blank row appended, and the last item of the view
                        ' is taken as that row.
                        sqlite.AppendBlank(oVoucherDataview)
                        iCurrRow = oVoucherDataview.Count - 1
                    End If
                End With
                oVoucherDatarowView = oVoucherDataview.Item(iCurrRow)
                Dim drVoucher As DataRowView = oVoucherDataview.Item(iCurrRow)
                Dim objFL, cCode, objRF As Object
                Dim txtFN As TextBox
                Dim strKey As String
                For Each ctrl In frmVoucher.Controls
                    ' The column name is the control name with its first three characters removed,
                    ' so a control named "chkActive" writes column "Active". A checked box stores
                    ' 1 and an unchecked one stores 0.
                    If InStr(ctrl.Tag, "FL") > 0 Then  'Logical
                        Dim objLG As CheckBox = ctrl
                        objFL = Microsoft.VisualBasic.Right(ctrl.Name, ctrl.Name.Length - 3)
                        If objLG.Checked = True Then
                            drVoucher.Item(objFL) = 1
                        Else
                            drVoucher.Item(objFL) = 0
                        End If
                    End If
                    If InStr(ctrl.Tag, "RF") > 0 Then     'Reference
                        objRF = Microsoft.VisualBasic.Right(ctrl.Name, ctrl.Name.Length - 3)
                        drVoucher.Item(objRF) = ctrl.Text
                    ElseIf Left(ctrl.Tag, 1) = "F" Then   'Field
                        If InStr(LCase(ctrl.GetType.ToString), "system.windows.forms.combobox") <= 0 Then 'Not Combobox
                            txtFN = ctrl
                            cCode = Microsoft.VisualBasic.Right(ctrl.Name, ctrl.Name.Length - 3)
                            ' The second character of the Tag picks the conversion. C and T copy
                            ' the text, N uses Val after removing spaces ("1 234" becomes 1234),
                            ' and D parses a date. Any other character copies the text.
                            strKey = Mid(ctrl.Tag, 2, 1)
                            If strKey = "C" Then
                                drVoucher.Item(cCode) = ctrl.Text
                            ElseIf strKey = "T" Then
                                drVoucher.Item(cCode) = ctrl.Text
                            ElseIf strKey = "N" Then
                                drVoucher.Item(cCode) = Val(Replace(ctrl.Text, " ", ""))
                            ElseIf strKey = "D" Then
                                If ctrl.Text = fox.GetEmptyDate Then
                                    drVoucher.Item(cCode) = DBNull.Value
                                Else
                                    ' Text that CDate cannot parse raises an exception that leaves
                                    ' this method before anything is saved.
                                    Dim dValue As Date = CDate(Replace(ctrl.Text, " ", ""))
                                    ' For the NGAY_CT column the date text is compared with fixed
                                    ' month and year strings. Because the comparison is on text, a
                                    ' later year shows a message and leaves the method before the
                                    ' row is written.
                                    If cCode.ToString().Trim().ToUpper() = "NGAY_CT" Then
                                        If Microsoft.VisualBasic.Right(ctrl.Text.Trim(), 7) = "12/2012" Then
                                            MsgBox("Hết tháng 12/2012 Phần mềm sẽ hết hạn sử dụng! Liên hệ để đăng ký cho năm tiếp theo. Website: www.vendor.example")
                                        End If
                                        If Microsoft.VisualBasic.Right(ctrl.Text.Trim(), 4) > "2012" Then
                                            MsgBox("Hết hạn sử dụng. Liên hệ Công ty ABC để được hỗ trợ. Tel: 01 234 567 89; 0900 000 000; website: www.vendor.example")
                                            Exit Sub
                                        End If
                                    End If
                                    drVoucher.Item(cCode) = dValue
                                End If
                            Else
                                drVoucher.Item(cCode) = ctrl.Text
                            End If
                        Else  'Combobox
                            Dim lostrvalue As String
                            Dim mCBO As ComboBox = ctrl
                            ' A missing selection becomes an empty string, so a combo box without
                            ' a value stores "" for text columns and 0 for numeric ones.
                            lostrvalue = If(mCBO.SelectedValue, "").ToString.Trim
                            cCode = Microsoft.VisualBasic.Right(ctrl.Name, ctrl.Name.Length - 3)
                            strKey = Mid(ctrl.Tag, 2, 1)
                            If strKey = "C" Then
                                drVoucher.Item(cCode) = lostrvalue
                            ElseIf strKey = "T" Then
                                drVoucher.Item(cCode) = lostrvalue
                            ElseIf strKey = "N" Then
                                drVoucher.Item(cCode) = Val(Replace(lostrvalue, " ", ""))
                            ElseIf strKey = "D" Then
                                ' Compared with the same empty-date text used by the
                                ' required-field check; a match stores DBNull.
                                If lostrvalue = fox.GetEmptyDate Then
                                    drVoucher.Item(cCode) = DBNull.Value
                                Else
                                    drVoucher.Item(cCode) = CDate(Replace(lostrvalue, " ", ""))
                                End If
                            Else
                                drVoucher.Item(cCode) = lostrvalue
                            End If
                        End If
                    End If
                Next
                Try
                    ' As with the detail lines, a failure to stamp the audit fields does not stop
                    ' the save.
                    SetDatetime(appConn, drVoucher, cAction)
                Catch
                End Try
                ' Commits the edits made through the DataRowView, so the DataRow handed to the SQL
                ' helpers holds the new values.
                oVoucherDataview.Item(iCurrRow).EndEdit()
                Dim mdr As DataRow = drVoucher.Row
                If cAction = "New" Then
                    ' When no base table is named, the write goes to cTableVoucher, the same table
                    ' used for the key check.
                    If Len(cBaseTableVoucher.Trim) = 0 Then
                        sqlite.SQLInsert(appConn, cTableVoucher, mdr)
                    Else
                        sqlite.SQLInsert(appConn, cBaseTableVoucher, mdr)
                    End If
                Else
                    ' "1=1" lets every key term start with " AND ". Each key field adds "field =
                    ' literal" from the old key, so a record whose key was edited is still found.
                    Dim cWhere As String = "1=1"
                    Dim i As Integer
                    Dim ofield As String
                    ' The key names and the old values are split on commas at the same positions.
                    ' With cFieldKey "A, B" and strOldCode "x, y", the condition becomes "1=1 AND
                    ' A = x AND B = y".
                    For i = 1 To fox.GetWordCount(cFieldKey, ","c)
                        ofield = Trim(fox.GetWordNum(cFieldKey, i, ","c))
                        cWhere = cWhere & " AND " & ofield & " = " & Trim(fox.GetWordNum(strOldCode, i, ","c))
                    Next i
                    If Len(cBaseTableVoucher.Trim) = 0 Then
                        sqlite.SQLUpdate(appConn, cTableVoucher, mdr, cWhere)
                    Else
                        sqlite.SQLUpdate(appConn, cBaseTableVoucher, mdr, cWhere)
                    End If
                End If
                drVoucher = Nothing
            End If
        End If
    End Sub

    '============================================================
    ' Name       : SetDatetime
    ' Purpose    : Save data into Datetime0, Datetime2, User_id0, User_id2
    '============================================================
    Public Shared Sub SetDatetime(ByVal cn As System.Data.SQLite.SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
        ' Datetime0 and User_id0 hold the creation stamp, while Datetime2 and User_id2 hold the
        ' latest save. The time is read from SQLite as local time, and the user id is read from
        ' the registry key "CurrUserID".
        Dim ods As New DataSet
        Dim cSql As String = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
        sqlite.SQLRetrieve(cn, cSql, "serverdate", ods)
        Dim dts As Date
        ' The timestamp comes from the database query (SQLite's local time), and only the first
        ' row is read.
        dts = ods.Tables("serverdate").Rows(0).Item("dts")
        ods = Nothing
        Dim mUserID As String = Reg.GetRegistryKey("CurrUserID")
        If cAction = "New" Then
            oDataRowView.Item("Datetime0") = dts
            oDataRowView.Item("Datetime2") = dts
            oDataRowView.Item("User_id0") = mUserID
            oDataRowView.Item("User_id2") = mUserID
        Else
            ' On an edit the creation stamps are kept and are only filled when still DBNull. The
            ' last-change stamps are always overwritten.
            If IsDBNull(oDataRowView.Item("Datetime0")) Then
                oDataRowView.Item("Datetime0") = dts
            End If
            If IsDBNull(oDataRowView.Item("User_id0")) Then
                oDataRowView.Item("User_id0") = mUserID
            End If

            oDataRowView.Item("Datetime2") = dts
            oDataRowView.Item("User_id2") = mUserID
        End If
    End Sub

End Class
