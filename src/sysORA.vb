' Loads name and value rows from an SQLite table into the caller's Visual Basic Collection, keyed
' by the trimmed, upper-cased name and converted by a one-letter type code. InitOptions reads the
' options table and InitVar reads the sysvar table, with identical steps. Calling both on one
' collection merges the two sets, and a name already present makes Collection.Add throw. Rows
' whose type code is not C, N, D or L are skipped without error.
Imports System.Data
Imports System.Data.SQLite

Public Class sysORA

    Public Shared Sub InitOptions(ByVal oConn As SQLiteConnection, ByVal CollVar As Collection)
        Dim dsDataSet As New DataSet
        sqlite.SQLRetrieve(oConn, "select * from options", "options", dsDataSet)
        Dim dtTable As DataTable = dsDataSet.Tables("options")
        With dtTable
            Dim i As Integer
            For i = 0 To .Rows.Count - 1
                Dim sName, sVal As String, sType As Object
                ' Trimming and upper-casing mean ' rate ' and 'RATE' produce the same key.
                sName = UCase(Trim(.Rows(i).Item("Name")))
                sVal = Trim(.Rows(i).Item("Val"))
                sType = .Rows(i).Item("Type")
                If sType = "C" Then
                    CollVar.Add(sVal, sName)
                ElseIf sType = "N" Then
                    ' Val reads only the leading number, so '12.5kg' stores 12.5 and 'abc' stores
                    ' 0.
                    CollVar.Add(Val(sVal), sName)
                ElseIf sType = "D" Then
                    ' CDate throws on text that is not a date, which stops the loop partway.
                    CollVar.Add(CDate(sVal), sName)
                ElseIf sType = "L" Then
                    ' The flag is True only for the exact trimmed text '1', so '0', 'Y' or 'true'
                    ' all store False.
                    CollVar.Add(sVal = "1", sName)
                End If
            Next
            dsDataSet = Nothing
        End With
    End Sub

    Public Shared Sub InitVar(ByVal oConn As SQLiteConnection, ByVal CollVar As Collection)
        Dim dsDataSet As New DataSet
        sqlite.SQLRetrieve(oConn, "select * from sysvar", "sysvar", dsDataSet)
        Dim dtTable As DataTable = dsDataSet.Tables("Sysvar")
        With dtTable
            Dim i As Integer
            For i = 0 To .Rows.Count - 1
                Dim sName, sVal As String, sType As Object
                sName = UCase(Trim(.Rows(i).Item("Name")))
                sVal = Trim(.Rows(i).Item("Val"))
                sType = .Rows(i).Item("Type")
                If sType = "C" Then
                    CollVar.Add(sVal, sName)
                ElseIf sType = "N" Then
                    CollVar.Add(Val(sVal), sName)
                ElseIf sType = "D" Then
                    CollVar.Add(CDate(sVal), sName)
                ElseIf sType = "L" Then
                    CollVar.Add(sVal = "1", sName)
                End If
            Next
            dsDataSet = Nothing
        End With
    End Sub

End Class
