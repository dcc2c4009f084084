Imports System.Data.SQLite

''' <summary>
''' Groups the helper classes used by data-entry forms: a key-restricted single-value text box, two
''' code-lookup binders that tie a code text box to a name label, and a loader that fills a form's
''' controls from a data row.
''' </summary>
Public Class Dirlib
    ''' <summary>
    ''' Turns a TextBox into a picker over a fixed comma-separated list of values. All direct typing
    ''' is suppressed, and the text changes only through the two paths in the KeyPress handler.
    ''' </summary>
    Public Class CharLib
        ''' <summary>
        ''' The list of allowed values, separated by commas and read through GetWordCount and
        ''' GetWordNum. Single characters found anywhere in this string can also be typed directly.
        ''' </summary>
        Private cFormat As String

        ''' <summary>
        ''' The instance only needs to live as long as the handlers attached here. The same handler
        ''' serves both KeyUp and KeyDown.
        ''' </summary>
        Public Sub New(ByVal txtChar As TextBox, ByVal sFormat As String)
            cFormat = sFormat
            AddHandler txtChar.KeyUp, AddressOf txtCharKeyUD
            AddHandler txtChar.KeyDown, AddressOf txtCharKeyUD
            AddHandler txtChar.KeyPress, AddressOf txtCharKeyPress
        End Sub
        Private Sub txtCharKeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
            ' Read-only or disabled boxes keep normal key behaviour. For every other box, the key
            ' press is marked handled first, so the typed character is never inserted by the
            ' TextBox itself.
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '-------------------------------------------------------------------------------------------------------
            e.Handled = True
            ' With MaxLength 1, any character contained in cFormat replaces the whole text, except
            ' space and comma. Space is reserved for cycling and comma is the list separator. For
            ' example, with cFormat "A,B,C", pressing "B" sets the text to "B".
            If InStr(cFormat, e.KeyChar) > 0 And sender.MaxLength = 1 And InStr(" ,", e.KeyChar) = 0 Then
                sender.Text = e.KeyChar
                Exit Sub
            End If

            ' Space advances to the next list entry after the current text and wraps at the end.
            ' With "A,B,C" and text "B", the loop stops at 2 and the text becomes "C". With text
            ' "C", nCount reaches 3, which equals the count, so it wraps to "A". Text that is not
            ' in the list also ends the loop at the last index and wraps to the first entry.
            If e.KeyChar = " " Then
                Dim nCount As Integer = 1
                ' The comparison is on trimmed values, so entries written with spaces after the
                ' commas, such as "A, B", still match.
                While Trim(GetWordNum(cFormat, nCount, ",")) <> Trim(sender.Text)
                    If nCount >= GetWordCount(cFormat, ",") Then
                        Exit While
                    End If
                    nCount = nCount + 1
                End While
                If nCount = GetWordCount(cFormat, ",") Then
                    nCount = 1
                Else
                    nCount = nCount + 1
                End If
                sender.Text = Trim(GetWordNum(cFormat, nCount, ","))
                Exit Sub
            End If
        End Sub
        ''' <summary>
        ''' Marks key up and key down as handled on editable boxes. Together with the KeyPress
        ''' handler, this keeps keyboard editing from changing the text.
        ''' </summary>
        Private Sub txtCharKeyUD(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '------------------------------------------------------
            e.Handled = True
        End Sub
    End Class
    ''' <summary>
    ''' Binds a code TextBox to a Label showing the matching name from a lookup table. When the box
    ''' is validated or double-clicked, the typed code is resolved through lookup.Lookup and
    ''' replaced by the code from the found row. The shared members are independent helpers for
    ''' existence checks, audit stamps and uniqueness checks.
    ''' </summary>
    Public Class DirLib
        ''' <summary>
        ''' cTable, cField and cFieldName are the lookup table, its code column and its name column.
        ''' cKey is a filter passed to the lookup. cKeyIn, when not blank, names a column that gets
        ''' an extra LIKE filter built from the typed text.
        ''' </summary>
        Private cTable, cField, cFieldName, cKey, cKeyIn As String
        Private cId As String
        Private bControl As Button
        Private oCode As TextBox
        Private oRef As Label
        ''' <summary>
        ''' When True, a blank code is accepted on validation and only clears the label, instead of
        ''' going through the lookup.
        ''' </summary>
        Private lBlank As Boolean
        Private osysConn As SQLiteConnection
        Private oappConn As SQLiteConnection
        Private isCancel As Boolean
        ''' <summary>
        ''' When set, both event handlers return before any lookup. The constructor starts it as
        ''' False.
        ''' </summary>
        Private Property Cancel() As Boolean
            Get
                Return isCancel
            End Get
            Set(ByVal value As Boolean)
                isCancel = value
            End Set
        End Property
        ''' <summary>
        ''' Stores the controls, connections and column names, then shows the name for whatever code
        ''' the box already holds. The handlers read these fields on every later event.
        ''' </summary>
        Public Sub New(ByVal txtCode As TextBox, ByVal lblRef As Label, ByVal sysConn As SQLiteConnection, ByVal appConn As SQLiteConnection, _
            ByVal sTable As String, ByVal sFieldCode As String, ByVal sFieldName As String, ByVal sId As String, ByVal sKey As String, ByVal isBlank As Boolean, ByVal oControl As Button, Optional ByVal sKeyIn As String = "")
            oCode = txtCode
            oRef = lblRef
            oappConn = appConn
            osysConn = sysConn
            cTable = sTable
            cField = sFieldCode
            cFieldName = sFieldName
            cId = sId
            cKey = sKey
            cKeyIn = sKeyIn
            lBlank = isBlank
            ' The initial label text comes from the app connection. The current text is trimmed
            ' and upper-cased, and single quotes are doubled so the value fits inside the quoted
            ' SQL literal.
            lblRef.Text = sqlite.GetValue(oappConn, sTable, cFieldName, cField & "= '" & Replace(Trim(UCase(txtCode.Text)), "'", "''") & "'")
            bControl = oControl
            ' Validated fires after focus leaves the box and validation passes. DoubleClick runs a
            ' similar lookup that ignores the lBlank rule.
            AddHandler oCode.Validated, AddressOf txtCodeCheck
            AddHandler oCode.DoubleClick, AddressOf txtCodeCheck2
            Cancel = False
        End Sub
        ''' <summary>
        ''' Checks each table in the comma-separated cTables for a row whose cField equals cCode. It
        ''' returns True at the first table that has one, and False if none do. Example: cTables
        ''' "A,B" queries A, and queries B only when A has no match.
        ''' </summary>
        Public Shared Function isExists(ByVal cn As SQLiteConnection, ByVal cCode As String, ByVal cField As String, ByVal cTables As String) As Boolean
            ' Cần cung cấp nhiều bảng kiểm tra
            Dim cName As String, n As Integer
            Dim dsexiste As New DataSet
            Dim cQuery As String

            isExists = False
            For n = 1 To GetWordCount(cTables, ",")
                cName = GetWordNum(cTables, n, ",")
                ' cCode is quoted and its single quotes are doubled. The table and column names
                ' are inserted as given. Each result is stored in the DataSet under the table's
                ' own name, so each table gets its own DataTable.
                cQuery = "SELECT EXISTS (SELECT * FROM " & cName & " WHERE " & cField & " = '" & Replace(cCode, "'", "''") & "') AS lEx"
                SQLRetrieve(cn, cQuery, cName, dsexiste)
                ' SQLite EXISTS returns 1 or 0, so the single result row is compared with 1.
                If dsexiste.Tables(cName).Rows(0).Item("lEx") = 1 Then
                    isExists = True
                    GoTo ExitProc
                End If
            Next
ExitProc:
            dsexiste = Nothing
        End Function
        ''' <summary>
        ''' Stamps audit columns on a row being edited. A "New" action fills both the creation pair
        ''' (Datetime0, User_id0) and the last-change pair (Datetime2, User_id2). Any other action
        ''' updates only the last-change pair. The row must have all four columns that the chosen
        ''' branch writes.
        ''' </summary>
        Public Shared Sub SetDatetime(ByVal cn As SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
            Dim nUserId As Integer
            Dim ds As New DataSet
            Dim cQuery As String
            ' The time is taken from the SQLite connection as local time, truncated to whole
            ' seconds by the strftime('%s') round trip. It is then converted to Date when it is
            ' read.
            cQuery = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
            SQLRetrieve(cn, cQuery, "serverdate", ds)
            Dim currdate As Date = ds.Tables("serverdate").Rows(0).Item("dts")
            ds = Nothing
            ' The user id comes from the CurrUserID value that GetRegistryKey returns, converted
            ' to Integer.
            nUserId = GetRegistryKey("CurrUserID")
            If cAction = "New" Then
                oDataRowView.Item("Datetime0") = currdate
                oDataRowView.Item("Datetime2") = currdate
                oDataRowView.Item("User_id0") = nUserId
                oDataRowView.Item("User_id2") = nUserId
            Else
                oDataRowView.Item("Datetime2") = currdate
                oDataRowView.Item("User_id2") = nUserId

            End If
        End Sub
        ''' <summary>
        ''' Validated handler. It builds the lookup filter, skips the lookup in the guarded cases,
        ''' and then either copies the found code and name into the box and label or clears both.
        ''' </summary>
        Private Sub txtCodeCheck(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim cKeyFind As String
            Try
                ' With cKeyIn set, the filter becomes cKey AND cKeyIn LIKE '%text%', so rows whose
                ' cKeyIn column contains the typed text also qualify. Example: cKey "1=1", cKeyIn
                ' "Ten" and text "ab" give "1=1 AND Ten like '%ab%'". Any error falls back to cKey
                ' alone.
                If Len(Trim(cKeyIn)) > 0 Then
                    cKeyFind = cKey & " AND " & cKeyIn & " like '%" & Replace(Trim(sender.Text), "'", "''") & "%'"
                Else
                    cKeyFind = cKey
                End If
            Catch ex As Exception
                cKeyFind = cKey
            End Try
            ' The filter is built before this guard, but only used after it. Read-only or disabled
            ' boxes and a set Cancel flag leave the text untouched.
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '-------------------------------------------------------------------------------------------------------
            If Cancel Then Exit Sub
            ' If focus moved to bControl, the lookup is skipped, so pressing that button does not
            ' first trigger a lookup on the code box. The names are compared without regard to
            ' case.
            If LCase(bControl.Name) = LCase(sender.FindForm.ActiveControl.Name) Then
                Exit Sub
            End If
            ' A blank code is allowed only when lBlank is set. Otherwise a blank value goes on to
            ' the lookup below.
            If lBlank AndAlso Trim(sender.Text) = "" Then
                oRef.Text = ""
                Exit Sub
            End If
            Dim row As DataRow
            ' lookup.Lookup receives both connections, the lookup id, the trimmed text, the base
            ' key and the combined filter. A returned row supplies the canonical code (cField) and
            ' its name (cFieldName).
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If

            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            ' No row was found, so the box and label are both emptied. After validation, the code
            ' box never keeps a value that has no matching row.
            sender.Text = ""
            oRef.Text = ""
        End Sub
        ''' <summary>
        ''' DoubleClick handler. It works like txtCodeCheck, but it has no lBlank shortcut, so a
        ''' blank box still goes to the lookup.
        ''' </summary>
        Private Sub txtCodeCheck2(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim cKeyFind As String
            Dim Ckey2 As String = Trim(sender.Text)
            ' An empty box uses a fixed marker text in the LIKE filter, so the pattern never
            ' becomes '%%'. The lookup value itself is still the trimmed box text.
            If Ckey2 = "" Then
                Ckey2 = "**hivi**"
            End If
            Try
                If Len(Trim(cKeyIn)) > 0 Then
                    cKeyFind = cKey & " AND " & cKeyIn & " like '%" & Replace(Ckey2, "'", "''") & "%'"
                Else
                    cKeyFind = cKey
                End If
            Catch ex As Exception
                cKeyFind = cKey
            End Try
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '-------------------------------------------------------------------------------------------------------
            If Cancel Then Exit Sub
            If LCase(bControl.Name) = LCase(sender.FindForm.ActiveControl.Name) Then
                Exit Sub
            End If

            Dim row As DataRow
            ' The found row replaces the box text and label, and when nothing is found both are
            ' cleared, as on validation.
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            sender.Text = ""
            oRef.Text = ""
        End Sub
        ''' <summary>
        ''' Returns True when no other row in cTable already has the given values in the
        ''' comma-separated cField columns. cValue items are inserted as SQL text as they are, so
        ''' string values must already carry their quotes.
        ''' </summary>
        Public Shared Function isValidCode(ByVal cn As SQLiteConnection, ByVal cValue As String, ByVal cField As String, ByVal cTable As String, ByVal cAction As String, ByVal nType As Boolean)
            Dim dsValue As DataSet
            Dim cQuery As String
            Dim cWhere As String, cWhere1 As String
            Dim cCurr As String, cField1 As String, i As Integer
            ' For "New", the query is WHERE (1=1 AND f1 = v1 ...). Example: cField "Ma" and cValue
            ' "'X01'" give WHERE (1=1 AND Ma = 'X01').
            If cAction = "New" Then
                cWhere = ""
                cWhere1 = "(1=1"
                For i = 1 To GetWordCount(cField, ",")
                    cCurr = Trim(GetWordNum(cValue, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere1 = cWhere1 & " AND " & cField1 & " = " & cCurr
                Next
                cWhere1 = cWhere1 & ")"
            Else
                ' For any other action, cAction holds the row's current values in the same comma
                ' order. The row itself is excluded with NOT (...). Example: cAction "'X00'" and
                ' cValue "'X01'" give WHERE NOT (1=1 AND Ma = 'X00') AND (1=1 AND Ma = 'X01').
                cWhere = "NOT (1=1"
                cWhere1 = "(1=1"
                For i = 1 To GetWordCount(cField, ",")
                    cCurr = Trim(GetWordNum(cAction, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere = cWhere & " AND " & cField1 & " = " & cCurr

                    cCurr = Trim(GetWordNum(cValue, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere1 = cWhere1 & " AND " & cField1 & " = " & cCurr
                Next
                cWhere = cWhere & ") AND "
                cWhere1 = cWhere1 & ")"

            End If
            ' CASE WHEN EXISTS yields 0 when a clashing row exists and 1 when none exists. That 1
            ' becomes the True result.
            cQuery = "SELECT CASE WHEN EXISTS(SELECT * FROM " & cTable & " WHERE " & cWhere & cWhere1
            cQuery = cQuery & ") THEN 0 ELSE 1 END AS Value"
            dsValue = New DataSet
            SQLRetrieve(cn, cQuery, "Value", dsValue)
            isValidCode = (dsValue.Tables("Value").Rows(0).Item("Value") = 1)
            dsValue = Nothing
        End Function
    End Class
    ''' <summary>
    ''' Same binder as DirLib, including identical shared helpers. The only difference is that
    ''' lookup on validation runs only for boxes whose Tag ends in "SEARCH", and an empty box uses a
    ''' different marker text on double-click.
    ''' </summary>
    Public Class DirLib2
        Private cTable, cField, cFieldName, cKey, cKeyIn As String
        Private cId As String
        Private bControl As Button
        Private oCode As TextBox
        Private oRef As Label
        Private lBlank As Boolean
        Private osysConn As SQLiteConnection
        Private oappConn As SQLiteConnection
        Private isCancel As Boolean
        Private Property Cancel() As Boolean
            Get
                Return isCancel
            End Get
            Set(ByVal value As Boolean)
                isCancel = value
            End Set
        End Property
        Public Sub New(ByVal txtCode As TextBox, ByVal lblRef As Label, ByVal sysConn As SQLiteConnection, ByVal appConn As SQLiteConnection, _
            ByVal sTable As String, ByVal sFieldCode As String, ByVal sFieldName As String, ByVal sId As String, ByVal sKey As String, ByVal isBlank As Boolean, ByVal oControl As Button, Optional ByVal sKeyIn As String = "")
            oCode = txtCode
            oRef = lblRef
            oappConn = appConn
            osysConn = sysConn
            cTable = sTable
            cField = sFieldCode
            cFieldName = sFieldName
            cId = sId
            cKey = sKey
            cKeyIn = sKeyIn
            lBlank = isBlank
            lblRef.Text = sqlite.GetValue(oappConn, sTable, cFieldName, cField & "= '" & Replace(Trim(UCase(txtCode.Text)), "'", "''") & "'")
            bControl = oControl
            AddHandler oCode.Validated, AddressOf txtCodeCheck
            AddHandler oCode.DoubleClick, AddressOf txtCodeCheck2
            Cancel = False
        End Sub
        ''' <summary>
        ''' Same per-table EXISTS scan as DirLib.isExists: True at the first table containing cCode
        ''' in cField.
        ''' </summary>
        Public Shared Function isExists(ByVal cn As SQLiteConnection, ByVal cCode As String, ByVal cField As String, ByVal cTables As String) As Boolean
            ' Cần cung cấp nhiều bảng kiểm tra
            Dim cName As String, n As Integer
            Dim dsexiste As New DataSet
            Dim cQuery As String

            isExists = False
            For n = 1 To GetWordCount(cTables, ",")
                cName = GetWordNum(cTables, n, ",")
                cQuery = "SELECT EXISTS (SELECT * FROM " & cName & " WHERE " & cField & " = '" & Replace(cCode, "'", "''") & "') AS lEx"
                SQLRetrieve(cn, cQuery, cName, dsexiste)
                If dsexiste.Tables(cName).Rows(0).Item("lEx") = 1 Then
                    isExists = True
                    GoTo ExitProc
                End If
            Next
ExitProc:
            dsexiste = Nothing
        End Function
        ''' <summary>
        ''' Same audit stamping as DirLib.SetDatetime: "New" fills both the creation and last-change
        ''' columns, and other actions fill only the last-change pair.
        ''' </summary>
        Public Shared Sub SetDatetime(ByVal cn As SQLiteConnection, ByVal oDataRowView As DataRowView, ByVal cAction As String)
            Dim nUserId As Integer
            Dim ds As New DataSet
            Dim cQuery As String
            cQuery = "SELECT datetime(strftime('%s','now'), 'unixepoch', 'localtime') AS dts"
            SQLRetrieve(cn, cQuery, "serverdate", ds)
            Dim currdate As Date = ds.Tables("serverdate").Rows(0).Item("dts")
            ds = Nothing
            nUserId = GetRegistryKey("CurrUserID")
            If cAction = "New" Then
                oDataRowView.Item("Datetime0") = currdate
                oDataRowView.Item("Datetime2") = currdate
                oDataRowView.Item("User_id0") = nUserId
                oDataRowView.Item("User_id2") = nUserId
            Else
                oDataRowView.Item("Datetime2") = currdate
                oDataRowView.Item("User_id2") = nUserId

            End If
        End Sub
        ''' <summary>
        ''' Validated handler gated on the control's Tag. Boxes not tagged for search keep whatever
        ''' was typed, without a lookup or a label update.
        ''' </summary>
        Private Sub txtCodeCheck(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim cKeyFind As String, cTagID As String
            Try
                ' The last six characters of the trimmed Tag must equal "SEARCH", ignoring case.
                ' For example, "FCSEARCH" qualifies and "FC" does not. Any error while reading the
                ' Tag also exits.
                cTagID = Right(Trim(sender.Tag), 6)
                If UCase(cTagID) <> "SEARCH" Then
                    Exit Sub
                End If
            Catch ex As Exception
                Exit Sub
            End Try

            Try
                If Len(Trim(cKeyIn)) > 0 Then
                    cKeyFind = cKey & " AND " & cKeyIn & " like '%" & Replace(Trim(sender.Text), "'", "''") & "%'"
                Else
                    cKeyFind = cKey
                End If
            Catch ex As Exception
                cKeyFind = cKey
            End Try
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '-------------------------------------------------------------------------------------------------------
            If Cancel Then Exit Sub
            If LCase(bControl.Name) = LCase(sender.FindForm.ActiveControl.Name) Then
                Exit Sub
            End If
            ' As in DirLib, a blank code is accepted only with lBlank set and just clears the
            ' label.
            If lBlank AndAlso Trim(sender.Text) = "" Then
                oRef.Text = ""
                Exit Sub
            End If
            Dim row As DataRow
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If

            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            sender.Text = ""
            oRef.Text = ""
        End Sub
        ''' <summary>
        ''' Double-click lookup, the same as DirLib.txtCodeCheck2. It does not check the Tag.
        ''' </summary>
        Private Sub txtCodeCheck2(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim cKeyFind As String
            Dim Ckey2 As String = Trim(sender.Text)
            If Ckey2 = "" Then
                ' The marker text keeps the LIKE pattern from being '%%' when the box is empty.
                Ckey2 = "***nokey***"
            End If
            Try
                If Len(Trim(cKeyIn)) > 0 Then
                    cKeyFind = cKey & " AND " & cKeyIn & " like '%" & Replace(Ckey2, "'", "''") & "%'"
                Else
                    cKeyFind = cKey
                End If
            Catch ex As Exception
                cKeyFind = cKey
            End Try
            If sender.ReadOnly Or Not sender.Enabled Then Exit Sub
            '-------------------------------------------------------------------------------------------------------
            If Cancel Then Exit Sub
            If LCase(bControl.Name) = LCase(sender.FindForm.ActiveControl.Name) Then
                Exit Sub
            End If

            Dim row As DataRow
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            row = lookup.Lookup(osysConn, oappConn, cId, Trim(sender.Text), cKey, cKeyFind)
            If IsNothing(row) = False Then
                sender.Text = row(cField)
                oRef.Text = row(cFieldName)
                Exit Sub
            End If
            sender.Text = ""
            oRef.Text = ""
        End Sub

        ''' <summary>
        ''' Same uniqueness test as DirLib.isValidCode. cAction is "New" or the comma-separated
        ''' current values, and the result is True when no clashing row exists.
        ''' </summary>
        Public Shared Function isValidCode(ByVal cn As SQLiteConnection, ByVal cValue As String, ByVal cField As String, ByVal cTable As String, ByVal cAction As String, ByVal nType As Boolean)
            Dim dsValue As DataSet
            Dim cQuery As String
            Dim cWhere As String, cWhere1 As String
            Dim cCurr As String, cField1 As String, i As Integer
            If cAction = "New" Then
                cWhere = ""
                cWhere1 = "(1=1"
                For i = 1 To GetWordCount(cField, ",")
                    cCurr = Trim(GetWordNum(cValue, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere1 = cWhere1 & " AND " & cField1 & " = " & cCurr
                Next
                cWhere1 = cWhere1 & ")"
            Else
                cWhere = "NOT (1=1"
                cWhere1 = "(1=1"
                For i = 1 To GetWordCount(cField, ",")
                    cCurr = Trim(GetWordNum(cAction, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere = cWhere & " AND " & cField1 & " = " & cCurr

                    cCurr = Trim(GetWordNum(cValue, i, ","))
                    cField1 = Trim(GetWordNum(cField, i, ","))
                    cWhere1 = cWhere1 & " AND " & cField1 & " = " & cCurr
                Next
                cWhere = cWhere & ") AND "
                cWhere1 = cWhere1 & ")"

            End If

            cQuery = "SELECT CASE WHEN EXISTS(SELECT * FROM " & cTable & " WHERE " & cWhere & cWhere1
            cQuery = cQuery & ") THEN 0 ELSE 1 END AS Value"
            dsValue = New DataSet
            SQLRetrieve(cn, cQuery, "Value", dsValue)
            isValidCode = (dsValue.Tables("Value").Rows(0).Item("Value") = 1)
            dsValue = Nothing
        End Function
    End Class

    ''' <summary>
    ''' Fills a form's controls from one DataRow and wires Enter to act as Tab on them. Which field
    ''' goes into which control is decided by control naming and Tag conventions.
    ''' </summary>
    Public Class LoadformDir
        ''' <summary>
        ''' Only direct children of frmDir are visited, so controls inside panels or group boxes are
        ''' not filled. DataGridView1 supplies number formats by column name. oOptions maps a format
        ''' key to a format string.
        ''' </summary>
        Public Sub b(ByVal frmDir As Form, ByVal oOptions As Collection, ByVal DataGridView1 As DataGridView, ByVal row1 As DataRow)
            For Each ofrm As Control In frmDir.Controls
                ' A Tag starting with "F" marks a bound control. The second Tag character picks
                ' the type: L logical, C character, D date, N numeric, anything else for the rest.
                If Left(ofrm.Tag, 1) = "F" Then
                    ' The field name is the control name without its first three characters. For
                    ' example, "txtMa_kh" reads column "Ma_kh".
                    Dim sFld As Object = Right(ofrm.Name, ofrm.Name.Length - 3)
                    If Mid(ofrm.Tag, 2, 1) = "L" Then
                        If InStr(LCase(ofrm.GetType.ToString), "system.windows.forms.radiobutton") <= 0 Then
                            ' Dac biet: CheckBox
                            Dim oChk As CheckBox = ofrm
                            Try
                                ' A CheckBox is checked when the field is non-null and converts to
                                ' a non-zero integer. Null, zero or a failed conversion leave it
                                ' unchecked.
                                If IsDBNull(row1.Item(sFld)) Then
                                    oChk.Checked = False
                                Else
                                    If CInt(row1.Item(sFld)) = 0 Then
                                        oChk.Checked = False
                                    Else
                                        oChk.Checked = True
                                    End If
                                End If
                            Catch ex As Exception
                                oChk.Checked = False
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        Else
                            ' Dac biet: Radio 
                            Dim oChk As RadioButton = ofrm
                            Try
                                If IsDBNull(row1.Item(sFld)) Then
                                    oChk.Checked = False
                                Else
                                    If CInt(row1.Item(sFld)) = 0 Then
                                        oChk.Checked = False
                                    Else
                                        oChk.Checked = True
                                    End If
                                End If
                            Catch ex As Exception
                                oChk.Checked = False
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        End If
                    ElseIf Mid(ofrm.Tag, 2, 1) = "C" Then
                        ' Non-combo controls here are treated as TextBox, and a null or failed
                        ' value becomes an empty string. Multiline boxes do not get the Enter
                        ' handler, so Enter can still add new lines.
                        If InStr(LCase(ofrm.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                            Dim txtTxt As TextBox
                            txtTxt = ofrm
                            Try
                                txtTxt.Text = row1.Item(sFld)
                            Catch ex As Exception
                                txtTxt.Text = ""
                            End Try
                            If Not txtTxt.Multiline Then
                                AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                            End If
                        Else
                            Dim cboCombo As ComboBox
                            Dim nItems As Integer, i As Integer

                            cboCombo = ofrm
                            Try
                                nItems = cboCombo.Items.Count
                                i = 0
                                ' Each candidate index is actually selected while searching, so
                                ' SelectedIndexChanged handlers run once per item tried. The match
                                ' compares the trimmed SelectedValue with the field as text.
                                While i < nItems
                                    cboCombo.SelectedIndex = i
                                    If cboCombo.SelectedValue.ToString.Trim = CStr(row1.Item(sFld)) Then Exit While
                                    i = i + 1
                                End While
                                ' If no item matched, or the search failed, the combo is painted
                                ' LightSalmon and falls back to the first item when there is one.
                                If i = nItems Then
                                    cboCombo.BackColor = Color.LightSalmon
                                    If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                                End If
                            Catch ex As Exception
                                cboCombo.BackColor = Color.LightSalmon
                                If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        End If
                    ElseIf Mid(ofrm.Tag, 2, 1) = "D" Then
                        ' Date fields use the txtDate control. A value that cannot be assigned is
                        ' replaced by the text GetEmptyDate returns.
                        If InStr(LCase(ofrm.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                            Dim txtDate As txtDate
                            txtDate = ofrm
                            Try
                                txtDate.Value = row1.Item(sFld)
                            Catch ex As Exception
                                txtDate.Text = GetEmptyDate()
                            End Try
                            If Not txtDate.Multiline Then
                                AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                            End If
                        Else
                            Dim cboCombo As ComboBox
                            Dim nItems As Integer, i As Integer

                            cboCombo = ofrm
                            Try
                                nItems = cboCombo.Items.Count
                                i = 0
                                While i < nItems
                                    cboCombo.SelectedIndex = i
                                    If cboCombo.SelectedValue.ToString.Trim = CStr(row1.Item(sFld)) Then Exit While
                                    i = i + 1
                                End While
                                If i = nItems Then
                                    cboCombo.BackColor = Color.LightSalmon
                                    If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                                End If
                            Catch ex As Exception
                                cboCombo.BackColor = Color.LightSalmon
                                If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        End If
                    ElseIf Mid(ofrm.Tag, 2, 1) = "N" Then
                        If InStr(LCase(ofrm.GetType.ToString), "system.windows.forms.combobox") <= 0 Then
                            Dim txtNumber As txtNumeric
                            txtNumber = ofrm
                            ' When the grid column of the same field has a format starting with
                            ' "#", that format is used. Otherwise the control's current Format is
                            ' used as a key into oOptions, and a missing key gives an empty
                            ' format.
                            If Mid(DataGridView1.Columns(Right(ofrm.Name, ofrm.Name.Length - 3)).DefaultCellStyle.Format, 1, 1) = "#" Then
                                txtNumber.Format = DataGridView1.Columns(Right(ofrm.Name, ofrm.Name.Length - 3)).DefaultCellStyle.Format
                            Else
                                Dim cFmt As String
                                Try
                                    cFmt = oOptions(txtNumber.Format.Trim)
                                Catch ex As Exception
                                    cFmt = ""
                                End Try
                                txtNumber.Format = cFmt
                            End If
                            ' MaxLength follows the format's length. For example, "#,##0.00"
                            ' allows 8 characters, and an empty format gives 0.
                            txtNumber.MaxLength = txtNumber.Format.Length
                            Try
                                ' A null or unconvertible value shows as 0.
                                txtNumber.Value = row1.Item(sFld)
                            Catch ex As Exception
                                txtNumber.Value = 0
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        Else
                            Dim cboCombo As ComboBox
                            Dim nItems As Integer, i As Integer

                            cboCombo = ofrm
                            Try
                                nItems = cboCombo.Items.Count
                                i = 0
                                While i < nItems
                                    cboCombo.SelectedIndex = i
                                    ' Numeric combos match by comparing values as Double rather
                                    ' than as text, so "1" and "1.0" count as equal.
                                    If CDbl(cboCombo.SelectedValue) = CDbl(row1.Item(sFld)) Then Exit While
                                    i = i + 1
                                End While
                                If i = nItems Then
                                    cboCombo.BackColor = Color.LightSalmon
                                    If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                                End If
                            Catch ex As Exception
                                cboCombo.BackColor = Color.LightSalmon
                                If cboCombo.Items.Count > 0 Then cboCombo.SelectedIndex = 0
                            End Try
                            AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                        End If
                    Else
                        ' Untyped bound controls get the Enter handler only if they cast to
                        ' TextBox. For other controls the cast throws and they are skipped. A
                        ' plain System.Windows.Forms.TextBox contains "text" but not "txt", so it
                        ' passes neither test below.
                        Try
                            Dim txtMultiLine As TextBox
                            txtMultiLine = ofrm
                            If InStr(LCase(ofrm.GetType.ToString), "text") <> 0 And InStr(LCase(ofrm.GetType.ToString), "txt") <> 0 Then
                                AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                            End If
                            ' A TextBox subclass whose type name lacks "text" is wired only when
                            ' it is single-line.
                            If InStr(LCase(ofrm.GetType.ToString), "text") = 0 And Not txtMultiLine.Multiline Then
                                AddHandler ofrm.KeyPress, AddressOf txtKeyPressEnter
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                End If
            Next

        End Sub
        ''' <summary>
        ''' Shared handler that turns Enter into Tab, so focus moves to the next control in tab
        ''' order. The Enter key press itself is not marked handled.
        ''' </summary>
        Public Shared Sub txtKeyPressEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
            If e.KeyChar = ChrW(Keys.Enter) Then
                SendKeys.Send("{Tab}")
            End If
        End Sub
    End Class
End Class
