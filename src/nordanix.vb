Imports System.Data.OracleClient
Imports System.Data.SQLite
''' <summary>
''' Shared helpers that build Oracle SQL text from DataRow values and run it on an OracleConnection;
''' inserts, updates and lookups all end in ORARetrieve or ORAExecute.
''' </summary>
Public Class Oracle
#Region "Retrieving"
	''' <summary>
	''' Fills ds under the name cTable_Alias and returns that same DataSet, so callers can use
	''' either the ByRef argument or the result; the adapter opens and closes the connection itself
	''' if it was closed.
	''' </summary>
	Public Shared Function ORARetrieve(ByVal toConn As OracleConnection, ByVal tcORA As String, ByVal cTable_Alias As String, ByRef ds As DataSet)
		Dim DataAdapter As New OracleDataAdapter(tcORA, toConn)
		DataAdapter.Fill(ds, cTable_Alias)
		Return ds
	End Function
#End Region

	''' <summary>
	''' Builds an INSERT that lists only those table columns that also exist in toRow, in the
	''' table's column order, with values written as SQL literals by ConvertVS2ORAType; returns the
	''' affected-row count from ORAExecute.
	''' </summary>
	Public Shared Function ORAInsert(ByVal toConn As OracleConnection, ByVal cTable As String, ByVal toRow As DataRow)
		Dim i As Integer, lc As String, ds As New DataSet()
		' "WHERE 1 = 0" returns no rows but still brings back the column schema, so column names
		' and .NET data types come from the database rather than from toRow.
		ORARetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)
		lc = "INSERT INTO " & cTable & "("
		For i = 0 To ds.Tables("cStruct").Columns.Count - 1
			If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
				' The text ends with "(" only before the first column is added, so that check
				' decides the comma; columns ID and NAME give "INSERT INTO T(ID,NAME".
				lc = lc & IIf(lc.EndsWith("("), "", ",") & ds.Tables("cStruct").Columns(i).ColumnName
			End If
		Next

		lc = lc & ") VALUES ("

		For i = 0 To ds.Tables("cStruct").Columns.Count - 1
			If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
				' This second pass uses the same column order and the same IsField test, so each
				' value lines up with its column name; the schema's DataType, not the runtime type
				' of the value, chooses the literal format.
				lc = lc & IIf(lc.EndsWith("("), "", ",") & ConvertVS2ORAType(toRow(ds.Tables("cStruct").Columns(i).ColumnName), ds.Tables("cStruct").Columns(i).DataType.ToString)
			End If
		Next

		lc = lc & ")"
		ds = Nothing
		Return ORAExecute(toConn, lc)
	End Function

#Region "Database Helper"
	''' <summary>
	''' Returns True when the row's table has a column named cField, and False when indexing by that
	''' name throws; the value that was read is discarded.
	''' </summary>
	Public Shared Function IsField(ByVal toRow As DataRow, ByVal cField As String)
		Dim r As Object
		Try
			r = toRow(cField)
			r = True
		Catch ex As Exception
			Return False
		End Try
		Return r
	End Function

	''' <summary>
	''' Returns the ExecuteNonQuery row count; the connection must already be open, since
	''' OracleCommand does not open it.
	''' </summary>
	Public Shared Function ORAExecute(ByRef toConn As OracleConnection, ByVal tcORA As String)
		Dim cmd As New OracleCommand(tcORA, toConn)
		Return cmd.ExecuteNonQuery
	End Function

	''' <summary>
	''' Turns a value into SQL literal text chosen by the type name sType, falling back to the
	''' value's runtime type when sType is empty. DBNull depends on the type: strings become '',
	''' numbers and booleans 0, DateTime and binary NULL.
	''' </summary>
	Public Shared Function ConvertVS2ORAType(ByVal eValue As Object, ByVal sType As String)
		If sType = "" Then sType = eValue.GetType.ToString
		Select Case sType
			Case "System.Char", "System.String"
				If IsDBNull(eValue) Then
					Return "''"
				Else
					Return ConvertQMC2ORA(eValue)
				End If
			Case "System.Byte", "System.SByte", "System.Int16", "System.Int32", "System.Int64", "System.Decimal", "System.Double", "System.Integer", "System.Long", "System.Sort", "System.Single"
				If IsDBNull(eValue) Then
					Return "0"
				Else
					' The invariant culture keeps a dot as the decimal separator, so 3.5 is
					' written as 3.5 whatever the machine's locale.
					Return Convert.ToString(eValue, Globalization.CultureInfo.InvariantCulture)
				End If
			Case "System.Boolean"
				If IsDBNull(eValue) Then
					Return "0"
				Else
					Return IIf((eValue), "1", "0")
				End If
			Case "System.Date"
				If IsDBNull(eValue) Then
					Return "Convert(DateTime, NULL)"
				Else
					Return "'" & Format(eValue, "yyyyMMdd") & "'"
				End If
			Case "System.DateTime"
				If IsDBNull(eValue) Then
					Return "NULL"
				Else
					' The HH pattern and the HH24 mask both use a 24-hour clock, so the time of
					' day survives the round trip.
					Return "TO_DATE('" & Format(eValue, "yyyy-MM-dd HH:mm:ss") & "', 'YYYY-MM-DD HH24:MI:SS')"
				End If
			Case "System.Byte[]", "System.Guid"
				If IsDBNull(eValue) Then
					Return "NULL"
				Else
					' A Guid is turned into its bytes first; BitConverter writes bytes as "0A-1F",
					' and removing the dashes leaves the plain hex string HEXTORAW takes, e.g.
					' bytes 10 and 31 give HEXTORAW('0A1F').
					Return "HEXTORAW('" & BitConverter.ToString(If(TypeOf eValue Is Guid, eValue.ToByteArray, eValue)).Replace("-", "") & "')"
				End If
			' Any type name not listed is written as NULL, so that column's value is not carried
			' into the statement.
			Case Else
				Return "NULL"
		End Select
	End Function

	''' <summary>
	''' Quotes text for Oracle. Text with no apostrophe is just wrapped, so abc becomes " 'abc'".
	''' Otherwise each pass closes the text between the previous apostrophe position nLast and the
	''' next one nLoc as a literal and joins CHR(39). For O'Hara with nLoc 2 this gives "'O' ||
	''' CHR(39) || ".
	''' </summary>
	Public Shared Function ConvertQMC2ORA(ByVal cORAValue)
		Dim i As Integer, nLoc As Integer, nLast As Integer
		Dim cOut As String = ""
		If InStr(cORAValue, "'") <= 0 Then
			Return " '" + Convert.ToString(cORAValue) + "'"
		End If

		cOut = ""
		nLast = 0

		For i = 1 To fox.Occurs("'"c, cORAValue)
			nLoc = fox.At("'", cORAValue, i)
			cOut = cOut & "'" & Mid(cORAValue, nLast + 1, nLoc - nLast - 1) + "' || CHR(39) || "
			nLast = nLoc
		Next
		' The text after the last apostrophe becomes the final literal, so the O'Hara example ends
		' as 'O' || CHR(39) ||  'Hara'.
		Return cOut & " '" & Mid(cORAValue, nLoc + 1) & "'"

	End Function

	''' <summary>
	''' cKey is inserted as the condition text; when it is empty, the WHERE clause is left out and
	''' every row of cTable is deleted.
	''' </summary>
	Public Shared Function ORADelete(ByRef toConn As OracleConnection, ByVal cTable As String, ByVal cKey As String)
		Dim lcSQL As String = "DELETE FROM " & cTable
		If cKey <> "" Then lcSQL = lcSQL & " WHERE " & cKey
		Return ORAExecute(toConn, lcSQL)
	End Function

	''' <summary>
	''' Returns the first row the query yields, or Nothing when the key matches no row.
	''' </summary>
	Public Shared Function GetRow(ByRef toConn As OracleConnection, ByVal cTable As String, ByVal cKey As String)
		Dim ds As New DataSet
		Dim tblTmp
		Dim vSelect As String = "Select * FROM " & cTable & " WHERE " & cKey
		ORARetrieve(toConn, vSelect, cTable, ds)
		tblTmp = ds.Tables(cTable)
		If tblTmp.Rows.Count >= 1 Then Return tblTmp.Rows(0)
		Return Nothing
	End Function

	Public Shared Function GetValue(ByRef toConn As OracleConnection, ByVal cTable As String, ByVal cField As String, ByVal cKey As String)
		Dim ds As New DataSet
		Dim tblTmp
		' The alias xValue fixes the result column name whatever expression cField holds, so the
		' row can be read by that name.
		Dim vSelect As String = "Select " & cField & " AS xValue FROM " & cTable & " WHERE " & cKey
		ORARetrieve(toConn, vSelect, cTable, ds)
		tblTmp = ds.Tables(cTable)
		If tblTmp.Rows.Count >= 1 Then Return tblTmp.Rows(0).Item("xValue")
		Return Nothing
	End Function

	''' <summary>
	''' Returns True when cValue is free to use in cField. For any action other than "New", rows
	''' whose cField equals cAction are excluded, so cAction carries the record's current code. With
	''' nType False only an exact match blocks. With nType True, a stored code that starts with
	''' cValue also blocks, as does one that cValue starts with once trailing spaces are trimmed:
	''' stored AB blocks both A and ABC.
	''' </summary>
	Public Shared Function isValidCode(ByVal cn As OracleConnection, ByVal cValue As String, ByVal cField As String, ByVal cTable As String, ByVal cAction As String, ByVal nType As Boolean)
		Dim nError As Integer
		Dim tmp As New DataSet, tmp1 As New DataSet, vSelect, cWhere As String
		Dim vSelect1 As String
		If cAction = "New" Then
			cWhere = ""
		Else
			cWhere = "(" & cField & " <> :pAction) AND "
		End If
		If nType = False Then
			vSelect = "SELECT * FROM " & cTable & " WHERE " & cWhere & cField
			vSelect = vSelect & " = :pValue"
			FillCodeLookup(cn, vSelect, cValue, cAction, tmp)
			If tmp.Tables("tmp").Rows.Count > 0 Then nError = 1
		Else
			vSelect = "SELECT * FROM " & cTable & " WHERE " & cWhere & cField
			vSelect = vSelect & " LIKE (:pValue || '%')"
			vSelect1 = "SELECT * FROM " & cTable & " WHERE " & cWhere & ":pValue LIKE (RTRIM(" & cField & ") || '%')"
			FillCodeLookup(cn, vSelect, cValue, cAction, tmp)
			FillCodeLookup(cn, vSelect1, cValue, cAction, tmp1)
			If tmp.Tables("tmp").Rows.Count > 0 Or tmp1.Tables("tmp").Rows.Count > 0 Then nError = 1
		End If
		If nError > 0 Then
			' The result goes through a query on DUAL that returns 0 or 1, which is then compared
			' with 1 to give a Boolean.
			vSelect = "SELECT 0 AS Value from DUAL"
		Else
			vSelect = "SELECT 1 AS Value from DUAL"
		End If
		tmp = New DataSet
		Nordanix.Oracle.ORARetrieve(cn, vSelect, "Value", tmp)
		isValidCode = tmp.Tables("Value").Rows(0).Item("Value") = 1
		tmp = Nothing
	End Function

	''' <summary>
	''' Binds pValue every time, and pAction only for actions other than "New", matching the cWhere
	''' built by isValidCode; fills table "Tmp", which the caller reads back as "tmp" because
	''' DataSet table lookup ignores case.
	''' </summary>
	Private Shared Sub FillCodeLookup(ByVal cn As OracleConnection, ByVal vSelect As String, ByVal cValue As String, ByVal cAction As String, ByVal ds As DataSet)
		Dim cmd As New OracleCommand(vSelect, cn)
		cmd.Parameters.AddWithValue("pValue", Trim(cValue))
		If cAction <> "New" Then cmd.Parameters.AddWithValue("pAction", Trim(cAction))
		Dim da As New OracleDataAdapter(cmd)
		da.Fill(ds, "Tmp")
	End Sub

	Public Shared Function AppendBlank(ByVal toView As DataView) As DataRow
		' AllowNew is switched on first because AddNew throws on a view that disallows new rows.
		toView.AllowNew = True
		Dim newDataRowView As DataRowView = toView.AddNew
		Return newDataRowView.Row
	End Function

	''' <summary>
	''' Uses the same schema-driven column choice as ORAInsert and produces text like "UPDATE T SET
	''' A=1,B='x'"; when cKey is empty, the WHERE clause is left out and every row is updated.
	''' </summary>
	Public Shared Function ORAUpdate(ByRef toConn As OracleConnection, ByVal cTable As String, ByVal toRow As DataRow, ByVal cKey As String)
		Dim i As Integer, lc As String, ds As New DataSet()
		ORARetrieve(toConn, "SELECT * FROM " & cTable & " WHERE 1 = 0", "cStruct", ds)
		lc = "UPDATE " & cTable & " SET "

		For i = 0 To ds.Tables("cStruct").Columns.Count - 1
			If IsField(toRow, ds.Tables("cStruct").Columns(i).ColumnName) Then
				' The text ends with " SET " only before the first column is added, so that check
				' decides the comma.
				lc = lc & IIf(lc.EndsWith(" SET "), "", ",") & ds.Tables("cStruct").Columns(i).ColumnName
				lc = lc & "=" & ConvertVS2ORAType(toRow(ds.Tables("cStruct").Columns(i).ColumnName), ds.Tables("cStruct").Columns(i).DataType.ToString)
			End If
		Next

		If cKey <> "" Then lc = lc & " WHERE " & cKey
		ds = Nothing
		Return ORAExecute(toConn, lc)
	End Function

	''' <summary>
	''' Takes DataView sort syntax such as "NAME DESC"; an empty string clears the sort.
	''' </summary>
	Public Shared Sub SetOrderTo(ByVal tcFieldName As String, ByVal toView As DataView)
		toView.Sort = tcFieldName
	End Sub

	Public Shared Sub SetFilterTo(ByVal tcFilterExpression As String, ByVal toView As DataView)
		toView.RowFilter = tcFilterExpression
	End Sub
#End Region

End Class
Public Class RecID
	''' <summary>
	''' Reads RecNumber from dmstt and adds one, zero-pads it, puts the m_WrkStation option in front
	''' and the upper-cased voucher code after it, then writes the new counter back.
	''' </summary>
	Public Shared Function GetRecID(ByVal sysConn As SQLiteConnection, ByVal appConn As SQLiteConnection, ByVal oOptions As Collection, ByVal cVoucherCode As String) As String
		Dim nNumb As Double = CType(sqlite.GetValue(appConn, "dmstt", "RecNumber", "1=1"), Double) + 1, L As Short, st As String
		st = CStr(nNumb)
		' Each pass adds one zero until the digits reach 9, while longer numbers stay as they are;
		' e.g. workstation W1, counter 42 and voucher " inv " give W1000000043INV.
		For L = st.Trim.Length To 8
			st = "0" & st
		Next
		st = CType(oOptions("m_WrkStation"), String) + st + cVoucherCode.Trim.ToUpper
		' The counter is stored only after the ID is built, in a separate statement from the read.
		sqlite.SQLExecute(appConn, "UPDATE dmstt SET RecNumber = " & nNumb & "")
		Return st
	End Function
End Class

Public Class RecIDORA
	''' <summary>
	''' Oracle form that reads and increments RecNumber in tblOrder and adds no workstation prefix.
	''' </summary>
	Public Shared Function GetRecID(ByVal toConn As OracleConnection, ByVal cVoucherCode As String) As String
		Dim nNumb As Double = CDbl(Nordanix.Oracle.GetValue(toConn, "tblOrder", "RecNumber", "1=1")) + 1, L As Short, st As String
		st = CStr(nNumb)
		' The loop bound of 9 pads to 10 digits, so 43 becomes 0000000043 before the voucher code
		' is appended.
		For L = st.Trim.Length To 9
			st = "0" & st
		Next
		st = st + cVoucherCode.Trim.ToUpper
		nordanix.Oracle.ORAExecute(toConn, "UPDATE tblOrder SET RecNumber = " & nNumb & "")
		Return st
	End Function
End Class
