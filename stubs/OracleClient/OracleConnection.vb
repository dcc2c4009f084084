' Stand-in for Oracle's OracleConnection: the database is the SQLite file that the connection
' string's SERVICE_NAME names, and it supplies Oracle's one-row table DUAL with SYSDATE, the
' functions CHR, TO_DATE and HEXTORAW, and N'...' literals.
Imports System.Data
Imports System.Data.SQLite
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace System.Data.OracleClient
    Public NotInheritable Class OracleConnection
        Friend ReadOnly Inner As New SQLiteConnection
        Private cConnectionString As String = "", cFile As String = ""

        Public Property ConnectionString() As String
            Get
                Return cConnectionString
            End Get
            Set(ByVal Value As String)
                cConnectionString = Value
                Dim m As Match = Regex.Match(Value, "SERVICE_NAME\s*=\s*([^)]*?)\s*\)", RegexOptions.IgnoreCase)
                cFile = If(m.Success, m.Groups(1).Value, "")
                Inner.ConnectionString = "Data Source=" & cFile & ";"
            End Set
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            If Not IO.File.Exists(cFile) Then Throw New InvalidOperationException("ORA-12514: no database " & cFile)
            Inner.Open()
            Using cmd As New SQLiteCommand("CREATE TEMP VIEW IF NOT EXISTS DUAL AS SELECT 'X' AS DUMMY, datetime('now', 'localtime') AS SYSDATE", Inner)
                cmd.ExecuteNonQuery()
            End Using
            Bind("CHR", 1, Function(a) ChrW(CInt(a(0))).ToString)
            ' The date picture's YYYY, MM, DD, HH24, MI and SS; the date is kept as SQLite writes one.
            Bind("TO_DATE", 2, Function(a) Date.ParseExact(CStr(a(0)), CStr(a(1)).Replace("YYYY", "yyyy").Replace("DD", "dd").Replace("HH24", "HH").Replace("MI", "mm").Replace("SS", "ss"),
                                                            Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            Bind("HEXTORAW", 1, Function(a) Enumerable.Range(0, CStr(a(0)).Length \ 2).Select(Function(i) Convert.ToByte(CStr(a(0)).Substring(2 * i, 2), 16)).ToArray)
        End Sub

        Private Sub Bind(ByVal cName As String, ByVal nArgs As Integer, ByVal oCall As Func(Of Object(), Object))
            Inner.BindFunction(New SQLiteFunctionAttribute(cName, nArgs, FunctionType.Scalar), New SQLiteInvokeDelegate(Function(p, a) oCall(a)), Nothing)
        End Sub

        ' The statement with each N'...' literal written as '...'.
        Friend Shared Function InSQLite(ByVal cSQL As String) As String
            Dim aPart() As String = Regex.Split(cSQL, "('(?:[^']|'')*')") ' literals at odd places
            For i As Integer = 0 To aPart.Length - 2 Step 2
                aPart(i) = Regex.Replace(aPart(i), "\bN$", "", RegexOptions.IgnoreCase)
            Next
            Return String.Concat(aPart)
        End Function

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class
End Namespace
