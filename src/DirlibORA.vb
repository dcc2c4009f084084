' Ties a code TextBox to a name Label so that a typed code is checked against lookup data and its
' name is shown beside it. The constructor stores the table, field names and key filters, fills
' the label once from Oracle, and hooks the box's Validated event. Each time the box is validated,
' txtCodeCheck uses those stored values to call LookupORA.Lookup, then rewrites the box and label
' from the row it returns, or clears both. The shared helpers need no instance: isExists tests
' whether a code occurs in any of several tables, and SetDatetime stamps audit columns with the
' Oracle server time and the current user ID.
Imports System.Data.SQLite

Public Class DirlibORA
    Class DirLib
#Region " Declarations "
        Private oCode As TextBox
        Private oRef As Label
        Private toConn As SQLiteConnection
        Private toConnORA As OracleClient.OracleConnection
        Private cTable As String
        Private cField As String
        Private cFieldName As String
        Private cId As String
        Private cKey As String
        Private cKeyIn As String
        Private lBlank As Boolean
        ''' <summary>
        ''' Button whose focus suppresses the check, compared by name in txtCodeCheck.
        ''' </summary>
        Private bControl As Button
        ''' <summary>
        ''' While True, txtCodeCheck does nothing; the constructor starts it at False and only code
        ''' in this class can change it.
        ''' </summary>
        Private Property Cancel() As Boolean
            Set(ByVal Value As Boolean)
                isCancel = Value
            End Set
            Get
                Cancel = isCancel
            End Get
        End Property
        Private isCancel As Boolean
#End Region

        Public Sub New(ByVal txtCode As TextBox, ByVal lblRef As Label, ByVal toConn As SQLiteConnection, _
                ByVal toConnORA As OracleClient.OracleConnection, ByVal sTable As String, ByVal sFieldCode As String, _
                ByVal sFieldName As String, ByVal sId As String, ByVal sKey As String, ByVal isBlank As Boolean, _
                ByVal oControl As Button, Optional ByVal sKeyIn As String = "")
            oCode = txtCode
            oRef = lblRef
            Me.toConn = toConn
            Me.toConnORA = toConnORA
            cTable = sTable
            cField = sFieldCode
            cFieldName = sFieldName
            cId = sId
            cKey = sKey
            ' Optional; when blank, the lookup filter is cKey alone.
            cKeyIn = sKeyIn
            lBlank = isBlank

            ' Typed text is shown in upper case, so codes reach both lookups upper-cased.
            txtCode.CharacterCasing = CharacterCasing.Upper
            ' The label is filled once from the box's current text, with single quotes doubled so
            ' that O'K is sent as 'O''K'.
            lblRef.Text = Oracle.GetValue(toConnORA, sTable, cFieldName, cField + "= '" + Replace(Trim(txtCode.Text), "'", "''") + "'")
            bControl = oControl
            ' Validated fires after the box has passed validation on losing focus, which is when
            ' the check runs.
            AddHandler oCode.Validated, AddressOf Me.txtCodeCheck
            Me.Cancel = False
        End Sub
        ''' <summary>
        ''' Tables are tried in list order, and the loop stops at the first that has a row whose
        ''' cField equals cCode. With "A,B", table B is queried only if A has no match.
        ''' </summary>
        Public Shared Function isExists(ByVal cn As OracleClient.OracleConnection, ByVal cCode As String, _
                ByVal cField As String, ByVal cTables As String) As Boolean
            Dim cSQLstr, cName As String, iTmp As Integer, isTmpExists As Boolean
            Dim dsTmp As DataSet = New DataSet
            isTmpExists = False
            For iTmp = 1 To fox.GetWordCount(cTables, ",")
                cName = fox.GetWordNum(cTables, iTmp, ",")
                ' The query selects from DUAL, so it always yields one row with lEx set to 1 or 0,
                ' and Rows(0) is always present; the N prefix marks the literal as
                ' national-character.
                cSQLstr = "SELECT CASE WHEN EXISTS (SELECT * FROM " & cName & " WHERE " & cField & _
                        " = " & "N'" & Replace(cCode, "'", "''") & "') THEN 1 ELSE 0 END AS lEx FROM DUAL"
                ' Each table's result lands in its own DataTable of dsTmp, named after that table.
                Oracle.ORARetrieve(cn, cSQLstr, cName, dsTmp)
                If dsTmp.Tables(cName).Rows(0)("lEx") = 1 Then
                    isTmpExists = True
                    Exit For
                End If
            Next
            dsTmp = Nothing
            Return isTmpExists
        End Function
        ''' <summary>
        ''' When cAction is "New", both the creation pair (Datetime0, User_id0) and the change pair
        ''' (Datetime2, User_id2) get the same values. Any other action sets only the change pair.
        ''' SYSDATE makes the time the server's clock rather than the client's.
        ''' </summary>
        Public Shared Sub SetDatetime(ByVal cn As OracleClient.OracleConnection, ByVal oDataRowView As DataRowView, _
                ByVal cAction As String)
            Dim dServerdate As Date
            Dim iUser As Integer
            Dim dsTmp As DataSet = New DataSet
            Dim cSQL As String = "SELECT SYSDATE AS dts FROM DUAL"
            Oracle.ORARetrieve(cn, cSQL, "serverdate", dsTmp)
            dServerdate = dsTmp.Tables("serverdate").Rows(0)("dts")
            dsTmp = Nothing
            iUser = Reg.GetRegistryKey("CurrUserID")
            If cAction = "New" Then
                oDataRowView("Datetime0") = dServerdate
                oDataRowView("Datetime2") = dServerdate
                oDataRowView("User_id0") = iUser
                oDataRowView("User_id2") = iUser
            Else
                oDataRowView("Datetime2") = dServerdate
                oDataRowView("User_id2") = iUser
            End If
        End Sub
        Private Sub txtCodeCheck(ByVal sender As Object, ByVal e As EventArgs)
            Dim csqlwhere As String
            Dim oRowView As DataRow
            Try
                ' With cKeyIn set, the filter also matches the typed text anywhere in that field.
                ' For example, text "AB" gives cKey AND cKeyIn like '%AB%'. Any error while
                ' building it falls back to cKey alone.
                If Len(Trim(cKeyIn)) > 0 Then
                    csqlwhere = cKey + " AND " + cKeyIn + " like '%" + Replace(Trim(sender.Text), "'", "''") + "%'"
                Else
                    csqlwhere = cKey
                End If
            Catch
                csqlwhere = cKey
            End Try

            ' Read-only or disabled boxes are left untouched.
            If Not (sender.ReadOnly Or Not sender.Enabled) Then
                If Cancel = False Then
                    ' Names are compared case-insensitively, and when focus has moved to bControl
                    ' no lookup is made.
                    If LCase(sender.FindForm.ActiveControl.Name) <> LCase(bControl.Name) Then
                        ' A blank code, when allowed, just clears the label without a lookup.
                        If lBlank = True AndAlso Trim(sender.Text) = "" Then
                            oRef.Text = ""
                        Else
                            oRowView = LookupORA.Lookup(toConn, toConnORA, cId, Trim(sender.Text), cKey, csqlwhere)
                            If Not IsNothing(oRowView) Then
                                ' A found row replaces the typed text with the stored code, so
                                ' partial input becomes the full code.
                                sender.Text = oRowView(cField)
                                oRef.Text = oRowView(cFieldName)
                            Else
                                oRowView = LookupORA.Lookup(toConn, toConnORA, cId, Trim(sender.Text), cKey, csqlwhere)
                                If Not IsNothing(oRowView) Then
                                    sender.Text = oRowView(cField)
                                    oRef.Text = oRowView(cFieldName)
                                Else
                                    ' When neither lookup returns a row, both box and label are
                                    ' emptied, so an unmatched code never stays in the box.
                                    sender.Text = ""
                                    oRef.Text = ""
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Class
