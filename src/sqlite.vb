Imports System.Data.SQLite
Imports System.Math

Public Class sqlite

    ''' <summary>
    ''' Runs tcSQL through a data adapter on toConn and fills the caller's DataSet under the table
    ''' name tcAlias. The same ds is also returned, but callers here ignore that and read
    ''' ds.Tables(tcAlias). Filling an alias that already exists in ds adds the rows to that table.
    ''' </summary>
    Public Shared Function SQLRetrieve(ByVal toConn As SQLiteConnection, _
                                       ByVal tcSQL As String, _
                                       ByVal tcAlias As String, _
                                       ByRef ds As DataSet)
        Dim da As New System.Data.SQLite.SQLiteDataAdapter(tcSQL, toConn)
        da.Fill(ds, tcAlias)
        Return ds
    End Function

    ''' <summary>
    ''' Builds the INSERT from the target table's own column list and keeps only the columns that
    ''' toRow also has, so toRow may come from a narrower or different table. It returns the
    ''' affected-row count from SQLExecute.
    ''' </summary>
    Public Shared Function SQLInsert(ByVal toConn As SQLiteConnection, _
                                 ByVal cTable As String, _
                                 ByVal toRow As DataRow)
        Dim ds As New DataSet, i As Integer
        Dim cSQL As String


        ' WHERE 1 = 0 returns no rows but still fills the schema. This gives the column names and
        ' .NET types that decide each literal's format.
        SQLRetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)
        cSQL = "INSERT INTO " & cTable & "("
        For i = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
                ' A comma is added unless the text still ends with the opening parenthesis, which
                ' is only true for the first column. For a table with columns A, B, C and a row
                ' holding only A and C, the result is "INSERT INTO T(A,C".
                cSQL = cSQL & IIf(cSQL.EndsWith("("), "", ",") & ds.Tables("cStruct").Columns(i).ColumnName
            End If
        Next i
        cSQL = cSQL & ") VALUES ("
        ' This loop repeats the same filter in the same column order, so each value lines up with
        ' its name in the column list.
        For i = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
                ' The literal format follows the table column's declared type, not the runtime
                ' type of the row's value.
                cSQL = cSQL & IIf(cSQL.EndsWith("("), "", ",") & _
                ConvertVS2SQLType(toRow((ds.Tables("cStruct").Columns(i).ColumnName)), _
                ds.Tables("cStruct").Columns(i).DataType.ToString)
            End If
        Next i
        cSQL = cSQL & ")"
        ds = Nothing
        Return SQLExecute(toConn, cSQL)
    End Function


    ''' <summary>
    ''' Returns True when indexing toRow by cField succeeds and False when it throws. This makes it
    ''' a column-existence test; the value it reads is never used.
    ''' </summary>
    Public Shared Function IsField(ByVal toRow As DataRow, ByVal cField As String)
        Dim eValue
        IsField = True
        Try
            eValue = toRow(cField)
        Catch
            IsField = False
        End Try
    End Function

    ''' <summary>
    ''' ExecuteNonQuery returns the number of rows affected. The Using block disposes the command
    ''' even if execution throws.
    ''' </summary>
    Public Shared Function SQLExecute(ByRef toConn As SQLiteConnection, _
                                ByVal tcSQL As String)
        Using loSQL As New SQLiteCommand(tcSQL, toConn)
            Return loSQL.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Turns eValue into SQL literal text chosen by the .NET type name sType. An empty sType falls
    ''' back to the value's runtime type. DBNull becomes '' for text, 0 for numbers and booleans,
    ''' and NULL for dates, byte arrays and Guids. Any type name not listed becomes NULL.
    ''' </summary>
    Public Shared Function ConvertVS2SQLType(ByVal eValue As Object, ByVal sType As String)
        If sType = "" Then
            sType = eValue.GetType.ToString
        End If
        Select Case sType
            Case "System.Char", "System.String"
                If IsDBNull(eValue) Then
                    Return "''"
                Else
                    Return ConvertQMC2SQL(eValue)
                End If
            Case "System.Byte", "System.SByte", "System.Int16", "System.Int32", _
            "System.Int64", "System.Decimal", "System.Double", "System.Integer", _
            "System.Long", "System.Sort", "System.Single"
                If IsDBNull(eValue) Then
                    Return "0"
                Else
                    ' Uses the invariant culture so the decimal separator is always a period; 1.5
                    ' gives "1.5" on any machine locale.
                    Return Convert.ToString(eValue, Globalization.CultureInfo.InvariantCulture)
                End If
            Case "System.Boolean"
                If IsDBNull(eValue) Then
                    Return "0"
                Else
                    Return IIf(eValue, "1", "0")
                End If
            Case "System.Date"
                If IsDBNull(eValue) Then
                    Return "NULL"
                Else

                    ' Writes year, month and day digits with no separators. The DateTime branch
                    ' below uses dashes, a space, colons and a 24-hour clock instead.
                    Return "'" & Format(eValue, "yyyyMMdd") & "'"
                End If
            Case "System.DateTime"
                If IsDBNull(eValue) Then
                    Return "NULL"
                Else
                    Return "'" & Format(eValue, "yyyy-MM-dd HH:mm:ss") & "'"
                End If
            Case "System.Byte[]", "System.Guid"
                If IsDBNull(eValue) Then
                    Return "NULL"
                Else
                    ' A Guid is first turned into its byte array. BitConverter writes bytes as
                    ' dash-separated hex pairs, and removing the dashes gives a blob literal;
                    ' bytes {10, 27} become "0A-1B", then X'0A1B'.
                    Return "X'" & BitConverter.ToString(If(TypeOf eValue Is Guid, eValue.ToByteArray, eValue)).Replace("-", "") & "'"
                End If
            Case Else
                Return "NULL"
        End Select

    End Function


    ''' <summary>
    ''' Text with no apostrophe is wrapped in single quotes after a leading space. Otherwise each
    ''' apostrophe becomes CHAR(39), joined by || between quoted pieces. For "ab'cd" with nLoc = 3
    ''' from fox.At, the loop emits 'ab' || CHAR(39) || and the tail adds 'cd'.
    ''' </summary>
    Public Shared Function ConvertQMC2SQL(ByVal cSQLValue)
        Dim i
        Dim nLoc As Object = "", nLast, cOut
        If InStr(cSQLValue, "'") <= 0 Then
            Return " '" & Convert.ToString(cSQLValue) & "'"
        End If
        cOut = ""
        nLast = 0
        For i = 1 To fox.Occurs("'"c, cSQLValue)
            nLoc = fox.At("'", cSQLValue, i)
            ' Mid from nLast + 1 with length nLoc - nLast - 1 takes only the characters strictly
            ' between the previous position and the current one. Two apostrophes next to each
            ' other therefore give an empty '' piece.
            cOut = cOut & "'" & Mid(cSQLValue, nLast + 1, nLoc - nLast - 1) & "' || CHAR(39) || "
            nLast = nLoc
        Next
        ' The tail is everything after the last position found in the loop.
        Return cOut & " '" & Mid(cSQLValue, nLoc + 1) & "'"
    End Function

    ''' <summary>
    ''' cKey is raw WHERE text. An empty cKey leaves out the WHERE clause, so every row is deleted.
    ''' </summary>
    Public Shared Function SQLDelete(ByRef toConn As SQLiteConnection, _
                             ByVal cTable As String, ByVal cKey As String)
        Dim cSQL As String
        cSQL = "DELETE FROM " & cTable
        If cKey <> "" Then
            cSQL = cSQL & " WHERE " & cKey
        End If
        Return SQLExecute(toConn, cSQL)
    End Function


    ''' <summary>
    ''' Returns the first matching row, or Nothing when there is no match. The returned DataRow
    ''' still belongs to the table in this method's local DataSet.
    ''' </summary>
    Public Shared Function GetRow(ByRef toConn As SQLiteConnection, _
                            ByVal cTable As String, _
                          ByVal cKey As String)
        Dim ds As New DataSet, toTable

        SQLRetrieve(toConn, "Select * FROM " & cTable & " WHERE " & cKey, cTable, ds)
        toTable = ds.Tables(cTable)

        If toTable.Rows.Count() >= 1 Then
            Return toTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    Public Shared Function GetValue(ByRef toConn As SQLiteConnection, _
                                   ByVal cTable As String, _
                                   ByVal cField As String, _
                                   ByVal cKey As String)
        Dim ds As New DataSet, toTable

        ' Aliasing cField as xValue gives the result a fixed column name, even when cField is an
        ' expression.
        SQLRetrieve(toConn, "Select " & cField & " AS xValue FROM " & cTable & " WHERE " & cKey, cTable, ds)
        toTable = ds.Tables(cTable)

        If toTable.Rows.Count() >= 1 Then
            Return toTable.Rows(0).Item("xValue")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when cValue is not already used in cField. With cAction = "New", all rows are
    ''' checked. Otherwise cAction holds the record's current code, and rows with that code are left
    ''' out so a record never clashes with itself. With nType True, a prefix clash in either
    ''' direction also counts.
    ''' </summary>
    Public Shared Function isValidCode(ByVal cn As SQLiteConnection, _
                                       ByVal cValue As String, _
                                       ByVal cField As String, _
                                       ByVal cTable As String, _
                                       ByVal cAction As String, _
                                       ByVal nType As Boolean)

        Dim cWHERE As String
        Dim cSQL As String
        Dim cSQL2 As String

        Dim ds As DataSet
        Dim ds2 As DataSet

        Dim Result As Integer


        If cAction = "New" Then
            cWHERE = ""
        Else
            cWHERE = "(" & cField & " <> '" & Replace(Trim(cAction), "'", "''") & "') AND "
        End If
        ds = New DataSet
        ds2 = New DataSet
        If Not nType Then
            cSQL = "SELECT * FROM " & cTable & " WHERE " & cWHERE & cField
            cSQL = cSQL & " = '" & Replace(Trim(cValue), "'", "''") & "'"
            SQLRetrieve(cn, cSQL, "Tmp", ds)
            ' The bang lookup asks for "tmp". DataTableCollection matches names case-insensitively
            ' when only one table matches, so it finds "Tmp".
            If ds.Tables!tmp.Rows.Count > 0 Then
                Result = 1
            End If
        Else
            cSQL = "SELECT * FROM " & cTable & " WHERE " & cWHERE & cField
            cSQL = cSQL & " LIKE ('" & Replace(Trim(cValue), "'", "''") & "%')"
            cSQL2 = "SELECT * FROM " & cTable
            ' This query checks the reverse direction: a stored code that is a prefix of cValue,
            ' with RTRIM removing the stored value's trailing spaces. With "AB" stored and "ABC"
            ' entered, the first query ('AB' LIKE 'ABC%') finds nothing, but this one ('ABC' LIKE
            ' 'AB%') matches, so the result is False.
            cSQL2 = cSQL2 & " WHERE " & cWHERE & "'" & Replace(Trim(cValue), "'", "''") & "' LIKE (RTRIM(" & cField & ") || '%')"
            SQLRetrieve(cn, cSQL, "Tmp", ds)
            SQLRetrieve(cn, cSQL2, "Tmp", ds2)
            If ds.Tables!tmp.Rows.Count > 0 Or ds2.Tables!tmp.Rows.Count > 0 Then
                Result = 1
            End If
        End If

        ' Result starts at 0 and stays 0 when neither branch finds a row.
        If Result > 0 Then
            cSQL = "SELECT 0 AS Value"
        Else
            cSQL = "SELECT 1 AS Value"
        End If
        ds = New DataSet
        SQLRetrieve(cn, cSQL, "Value", ds)
        ' The outcome is round-tripped through a one-row SELECT. It is True exactly when Result
        ' stayed 0.
        isValidCode = (ds.Tables("Value").Rows(0).Item("Value") = 1)
        ds = Nothing
    End Function

    ''' <summary>
    ''' Forces AllowNew on so that AddNew cannot throw on a read-only view. The new row stays
    ''' pending in the view until EndEdit is called on its DataRowView.
    ''' </summary>
    Public Shared Function AppendBlank(ByVal toView As DataView) As DataRow
        Dim toRowView As DataRowView

        toView.AllowNew = True
        toRowView = toView.AddNew()
        Return toRowView.Row
    End Function


    ''' <summary>
    ''' Uses the same schema-driven column filtering as SQLInsert, producing col=literal pairs. An
    ''' empty cKey leaves out the WHERE clause, so every row is updated.
    ''' </summary>
    Public Shared Function SQLUpdate(ByRef toConn As SQLiteConnection, _
                                    ByVal cTable As String, _
                                    ByVal toRow As DataRow, _
                                    ByVal cKey As String)
        Dim ds As New DataSet
        Dim cSQL As String, i As Integer

        SQLRetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)
        cSQL = "UPDATE " & cTable & " SET "

        For i = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
                ' A comma is added unless the text still ends with " SET ", which marks the first
                ' pair.
                cSQL = cSQL & IIf(cSQL.EndsWith(" SET "), "", ",") & ds.Tables("cStruct").Columns(i).ColumnName
                cSQL = cSQL & "=" & ConvertVS2SQLType(toRow(ds.Tables("cStruct").Columns(i).ColumnName), _
                    ds.Tables("cStruct").Columns(i).DataType.ToString)
            End If
        Next i
        If cKey <> "" Then
            cSQL = cSQL & " WHERE " & cKey
        End If
        ds = Nothing
        Return SQLExecute(toConn, cSQL)
    End Function


    Public Shared Sub SetOrderTo(ByVal tcFieldName As String, ByVal toView As DataView)
        ' tcFieldName uses DataView sort syntax, such as "Name DESC" or a comma-separated list.
        toView.Sort = tcFieldName
    End Sub

    Public Shared Sub SetFilterTo(ByVal tcFilterExpression As String, ByVal toView As DataView)
        ' Assigning an expression the DataView cannot parse throws at this line.
        toView.RowFilter = tcFilterExpression
    End Sub

End Class
