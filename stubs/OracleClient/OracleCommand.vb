' Stand-in for Oracle's OracleCommand and OracleDataAdapter, run on the connection's SQLite file
' (OracleConnection.InSQLite); :name parameters are added by their bare name.
Imports System.Data.SQLite

Namespace System.Data.OracleClient
    Public NotInheritable Class OracleCommand
        Friend ReadOnly Inner As SQLiteCommand

        Public Sub New(ByVal cSQL As String, ByVal oConn As OracleConnection)
            Inner = New SQLiteCommand(OracleConnection.InSQLite(cSQL), oConn.Inner)
        End Sub

        ''' <summary>
        ''' Gives SQLite's parameter collection, unlike System.Data.OracleClient, where Parameters
        ''' is an OracleParameterCollection.
        ''' </summary>
        Public ReadOnly Property Parameters() As SQLiteParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public NotInheritable Class OracleDataAdapter
        Private ReadOnly Inner As SQLiteDataAdapter

        Public Sub New(ByVal cSQL As String, ByVal oConn As OracleConnection)
            Inner = New SQLiteDataAdapter(OracleConnection.InSQLite(cSQL), oConn.Inner)
        End Sub

        Public Sub New(ByVal oCmd As OracleCommand)
            Inner = New SQLiteDataAdapter(oCmd.Inner)
        End Sub

        Public Function Fill(ByVal ds As DataSet, ByVal cTable As String) As Integer
            Return Inner.Fill(ds, cTable)
        End Function
    End Class
End Namespace
