''' <summary>
''' GETDATE() on the library's SQLite connections, as SQL Server has it: the current date and time.
''' getcon registers it, so every connection opened after getcon's first use has it.
''' </summary>
<System.Data.SQLite.SQLiteFunction("GETDATE", 0, System.Data.SQLite.FunctionType.Scalar)>
Public Class GETDATE
    Inherits System.Data.SQLite.SQLiteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return Now
    End Function
End Class
