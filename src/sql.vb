Option Strict Off
Option Explicit On
Public Class sql
	Public Shared Function SQLConnect(ByVal tcConnectionString As String) As Object
        Dim oConn As New System.Data.SqlClient.SqlConnection(tcConnectionString)

        oConn.Open()

        Return oConn
    End Function

    ''' <summary>
    ''' Runs tcSQL through a SqlDataAdapter and fills the table named tcAlias in ds, then returns
    ''' that same DataSet. Fill opens a closed connection and closes it again afterwards. If ds
    ''' already holds a table with that name, the new rows are added to it.
    ''' </summary>
    Public Shared Function SQLRetrieve(ByVal toConn As System.Data.SqlClient.SqlConnection, ByVal tcSQL As String, ByVal tcAlias As String, ByRef ds As System.Data.DataSet) As Object
        Dim sdapter As New System.Data.SqlClient.SqlDataAdapter(tcSQL, toConn)

        sdapter.Fill(ds, tcAlias)

        Return ds

    End Function

    ''' <summary>
    ''' Builds and runs an INSERT for cTable. First it reads the table's column schema with a query
    ''' that returns no rows. Both loops then apply the same IsField test in the same column order,
    ''' so the column list and the value list stay aligned.
    ''' </summary>
    Public Shared Function SQLInsert(ByVal toConn As System.Data.SqlClient.SqlConnection, ByVal cTable As String, ByVal toRow As System.Data.DataRow) As Object
        Dim lnFld As Integer, ds As New DataSet, cSQL As String

        SQLRetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)

        cSQL = "INSERT INTO " & cTable & "("

        For lnFld = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(lnFld).ColumnName) Then
                ' A comma goes in front only when the text does not end with "(", so columns A and
                ' B give "INSERT INTO T(A,B".
                cSQL &= IIf(cSQL.EndsWith("("), "", ",") & ds.Tables("cStruct").Columns(lnFld).ColumnName
            End If
        Next lnFld

        cSQL &= ") VALUES ("

        For lnFld = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(lnFld).ColumnName) Then
                ' The SQL literal is chosen by the database column's type, not by the type of the
                ' value held in the row.
                cSQL &= IIf(cSQL.EndsWith("("), "", ",") & ConvertVS2SQLType(toRow(ds.Tables("cStruct").Columns(lnFld).ColumnName), ds.Tables("cStruct").Columns(lnFld).DataType.ToString())
            End If
        Next lnFld

        cSQL &= ")"

        ds = Nothing

        ' Returns the affected-row count from ExecuteNonQuery.
        Return SQLExecute(toConn, cSQL)
    End Function
    ''' <summary>
    ''' Probes for the column by indexing the row. Any exception counts as "not a column", and the
    ''' result is a boxed Boolean.
    ''' </summary>
    Public Shared Function IsField(ByVal toRow As System.Data.DataRow, ByVal cField As String) As Object
        IsField = True
        Try
            Dim xValue As Object = toRow (cField)
        Catch e As Exception
            IsField = False
        End Try
    End Function
    ''' <summary>
    ''' The connection must already be open, because ExecuteNonQuery does not open it the way the
    ''' adapter's Fill does.
    ''' </summary>
    Public Shared Function SQLExecute(ByRef toConn As System.Data.SqlClient.SqlConnection, ByVal tcSQL As String) As Object
        Dim oCmd As New System.Data.SqlClient.SqlCommand(tcSQL, toConn)

        Return oCmd.ExecuteNonQuery
    End Function

    ''' <summary>
    ''' Turns a value into SQL literal text by matching a type name. An empty sType falls back to
    ''' the value's runtime type, which fails when eValue is Nothing. DBNull becomes an empty string
    ''' for text, 0 for numbers and booleans, and a converted or plain NULL for the other types. Any
    ''' type name not listed returns NULL.
    ''' </summary>
    Public Shared Function ConvertVS2SQLType(ByVal eValue As Object, ByVal sType As String) As Object
        If sType = "" Then
            sType = eValue.GetType().ToString()
        End If
        Select Case sType
            Case "System.Char", "System.String"
                If IsDBNull(eValue) Then
                    Return "''"
                Else
                    Return ConvertQMC2SQL(eValue)
                End If
            Case "System.Byte", "System.SByte", "System.Int16", "System.Int32", "System.Int64", "System.Decimal", "System.Double", "System.Integer", "System.Long", "System.Sort", "System.Single"
                If IsDBNull(eValue) Then
                    Return "0"
                Else
                    ' The invariant culture keeps the decimal point as a period, so 1.5 is written
                    ' as "1.5" whatever the machine's locale.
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
                    Return "Convert(DateTime, NULL)"
                Else
                    ' The unseparated yyyyMMdd form is read by SQL Server regardless of its
                    ' language setting.
                    Return "'" & Format(eValue, "yyyyMMdd") & "'"
                End If
            Case "System.DateTime"
                If IsDBNull(eValue) Then
                    Return "Convert(DateTime, NULL)"
                Else
                    Return "'" & Format(eValue, "yyyyMMdd HH:mm:ss") & "'"
                End If
            Case "System.Byte[]", "System.Guid"
                If IsDBNull(eValue) Then
                    Return "NULL"
                ElseIf TypeOf eValue Is Guid Then
                    Return "'" & eValue.ToString & "'"
                Else
                    ' BitConverter joins bytes with dashes, so bytes 1 and 171 give "01-AB", which
                    ' becomes 0x01AB.
                    Return "0x" & BitConverter.ToString(eValue).Replace("-", "")
                End If

        End Select
        Return "NULL"
    End Function
    ''' <summary>
    ''' Makes an N-prefixed Unicode literal. Text with apostrophes is cut at each apostrophe, and
    ''' the pieces are joined with CHAR(39). The Mid arithmetic treats nLoc as a 1-based position,
    ''' so "O'Neil" gives "N'O' + CHAR(39)+  N'Neil'".
    ''' </summary>
    Public Shared Function ConvertQMC2SQL(ByVal cSQLValue As Object) As Object
        If InStr(CType(cSQLValue, String), "'") <= 0 Then
            Return " N'" & Convert.ToString(cSQLValue) & "'"
        Else
            Dim i, nLoc, nLast

            Dim cOut As Object = ""
            nLast = 0
            For i = 1 To fox.Occurs("'"c, CType(cSQLValue, String))
                nLoc = fox.At("'", CType(cSQLValue, String), i)
                cOut += "N'" & Mid(cSQLValue, nLast + 1, nLoc - nLast - 1) & "' + CHAR(39)+ "
                nLast = nLoc
            Next i
            ' After the loop, nLoc holds the last apostrophe's position, so only the tail after it
            ' is left. A trailing apostrophe gives N''.
            Return cOut & " N'" & Mid(cSQLValue, nLoc + 1) & "'"
        End If
    End Function

    ''' <summary>
    ''' cKey is raw WHERE text. When it is empty, the statement deletes every row of the table.
    ''' </summary>
    Public Shared Function SQLDelete(ByRef toConn As System.Data.SqlClient.SqlConnection, ByVal cTable As String, ByVal cKey As String) As Object
        Dim cSQL As String

        cSQL = "DELETE FROM " & cTable
        If cKey <> "" Then
            cSQL &= " WHERE " & cKey
        End If

        SQLDelete = SQLExecute(toConn, cSQL)
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when there is none. The table name is reused as
    ''' the DataSet table name.
    ''' </summary>
    Public Shared Function GetRow(ByRef toConn As System.Data.SqlClient.SqlConnection, ByVal cTable As String, ByVal cKey As String) As Object
        Dim ds As New DataSet, cSQL As String

        cSQL = "Select * FROM " & cTable & " WHERE " & cKey
        SQLRetrieve(toConn, cSQL, cTable, ds)

        With ds.Tables(cTable)
            If .Rows.Count > 0 Then
                Return .Rows(0)
            Else
                Return Nothing
            End If
        End With

    End Function

    Public Shared Function GetValue(ByRef toConn As System.Data.SqlClient.SqlConnection, ByVal cTable As String, ByVal cField As String, ByVal cKey As String) As Object
        Dim ds As New DataSet, cSQL As String

        ' The xValue alias gives the column a fixed name to read back, whatever expression cField
        ' holds.
        cSQL = "Select " & cField & " AS xValue FROM " & cTable & " WHERE " & cKey
        SQLRetrieve(toConn, cSQL, cTable, ds)

        With ds.Tables(cTable)
            If .Rows.Count > 0 Then
                ' The result may be DBNull when the stored value is null.
                Return .Rows(0).Item("xValue")
            Else
                Return Nothing
            End If
        End With
    End Function

#Region "DataView Functions"

    ''' <summary>
    ''' AllowNew must be on before AddNew. The returned row stays pending in the view until its edit
    ''' is ended.
    ''' </summary>
    Public Shared Function AppendBlank(ByVal toView As System.Data.DataView) As DataRow
        toView.AllowNew = True

        Dim oRowView As DataRowView = toView.AddNew()
        Return oRowView.Row
    End Function

    ''' <summary>
    ''' Uses the same schema probe as SQLInsert and sets every table column that toRow also has. An
    ''' empty cKey updates all rows.
    ''' </summary>
    Public Shared Function SQLUpdate(ByRef toConn As System.Data.SqlClient.SqlConnection, ByVal cTable As String, ByVal toRow As System.Data.DataRow, ByVal cKey As String) As Object
        Dim lnFld As Integer, ds As New DataSet, cSQL As String

        SQLRetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)

        cSQL = "UPDATE " & cTable & " SET "

        For lnFld = 0 To ds.Tables("cStruct").Columns.Count - 1
            If IsField(toRow, ds.Tables("cStruct").Columns(lnFld).ColumnName) Then
                ' The comma test looks for the " SET " suffix, so the first assignment gets no
                ' comma.
                cSQL &= IIf(cSQL.EndsWith(" SET "), "", ",") & ds.Tables("cStruct").Columns(lnFld).ColumnName
                cSQL &= "=" & ConvertVS2SQLType(toRow(ds.Tables("cStruct").Columns(lnFld).ColumnName), ds.Tables("cStruct").Columns(lnFld).DataType.ToString())
            End If
        Next lnFld


        If cKey <> "" Then
            cSQL &= " WHERE " & cKey
        End If

        ds = Nothing
        Return SQLExecute(toConn, cSQL)

    End Function
#End Region

    Public Shared Sub SetOrderTo(ByVal tcFieldName As String, ByVal toView As System.Data.DataView)
        ' Uses DataView sort syntax, such as "Name DESC".
        toView.Sort = tcFieldName
    End Sub
    Public Shared Sub SetFilterTo(ByVal tcFilterExpression As String, ByVal toView As System.Data.DataView)
        toView.RowFilter = tcFilterExpression
    End Sub
End Class
