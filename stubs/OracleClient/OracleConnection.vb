' Stand-in for Oracle's OracleConnection: the database is the SQLite file that the connection
' string's SERVICE_NAME names, and it supplies Oracle's one-row table DUAL with SYSDATE.
Imports System.Data
Imports System.Data.SQLite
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
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class
End Namespace
