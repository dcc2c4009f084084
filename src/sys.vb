Imports System.Math
Imports System.Data.SQLite

Public Class sys


    ''' <summary>
    ''' Loads every options row into CollVar, keyed by the trimmed, upper-cased Name. Val is
    ''' converted by Type code: C stays text, N goes through Val, D through CDate, and L is True
    ''' only for "1". Rows with any other code are skipped. A name that repeats makes Collection.Add
    ''' throw.
    ''' </summary>
    Public Shared Sub InitOptions(ByVal oConn As SQLiteConnection, _
                               ByVal CollVar As Collection)
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim i As Integer, cName As String, cValue As String, vType As Object

        sqlite.SQLRetrieve(oConn, "select * from options", "options", ds)
        dt = ds.Tables("options")

        With dt
            For i = 0 To .Rows.Count - 1
                cName = UCase(Trim(.Rows(i).Item("Name")))
                cValue = Trim(.Rows(i).Item("Val"))
                vType = .Rows(i).Item("Type")
                If vType = "C" Then
                    CollVar.Add(cValue, cName, Nothing, Nothing)
                ElseIf vType = "N" Then
                    ' Val reads only the leading numeric part, so "12abc" gives 12 and non-numeric
                    ' text gives 0.
                    CollVar.Add(Val(cValue), cName, Nothing, Nothing)
                ElseIf vType = "D" Then
                    CollVar.Add(CDate(cValue), cName, Nothing, Nothing)
                ElseIf vType = "L" Then
                    CollVar.Add(cValue = "1", cName, Nothing, Nothing)
                End If
            Next i
        End With
        ds = Nothing
        dt = Nothing

    End Sub

    ''' <summary>
    ''' Applies the same conversion as InitOptions to the sysvar table. If both fill one collection,
    ''' a name present in both tables throws on the second Add.
    ''' </summary>
    Public Shared Sub InitVar(ByVal oConn As SQLiteConnection, _
                               ByVal CollVar As Collection)
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim i As Integer, cName As String, cValue As String, vType As Object

        sqlite.SQLRetrieve(oConn, "select * from sysvar", "sysvar", ds)
        ' The table is filled as "sysvar" but read here as "Sysvar"; DataTableCollection's
        ' case-insensitive lookup still finds it.
        dt = ds.Tables("Sysvar")

        With dt
            For i = 0 To .Rows.Count - 1
                cName = UCase(Trim(.Rows(i).Item("Name")))
                cValue = Trim(.Rows(i).Item("Val"))
                vType = .Rows(i).Item("Type")
                If vType = "C" Then
                    CollVar.Add(cValue, cName, Nothing, Nothing)
                ElseIf vType = "N" Then
                    CollVar.Add(Val(cValue), cName, Nothing, Nothing)
                ElseIf vType = "D" Then
                    CollVar.Add(CDate(cValue), cName, Nothing, Nothing)
                ElseIf vType = "L" Then
                    CollVar.Add(cValue = "1", cName, Nothing, Nothing)
                End If
            Next i
        End With
        ds = Nothing
        dt = Nothing

    End Sub
End Class
