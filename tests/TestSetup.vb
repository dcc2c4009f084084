' Test helpers: settings and databases made from the shipped data/ files, and dialogs answered.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Test classes that read settings or databases inherit this, so the setup runs before them.
Public MustInherit Class WithSettings
    Protected ReadOnly WorkDir As String = TestSetup.WorkDir
End Class

Public Module TestSetup
    Public ReadOnly DataDir As String = FindDataDir()
    Public ReadOnly WorkDir As String = MakeWorkDir()

    Private Function FindDataDir() As String
        Dim cDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(cDir, "data", "system.sql"))
            cDir = IO.Path.GetDirectoryName(cDir.TrimEnd("/"c))
        Loop
        Return IO.Path.Combine(cDir, "data") & "/"
    End Function

    ' A fresh folder with sysconfig.xml naming it and the two databases where getcon looks.
    Private Function MakeWorkDir() As String
        Dim cDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "nordanix-" & Guid.NewGuid.ToString("N")) & "/"
        IO.Directory.CreateDirectory(cDir)
        IO.File.WriteAllText(cDir & "sysconfig.xml", "<lanvevel><database>" & cDir & "db</database></lanvevel>")
        regXML.configfile = cDir & "sysconfig.xml"
        NewDatabase(cDir & "db\Database\Data\shivi2012.s3db", "system.sql")
        NewDatabase(cDir & "db\Database\Data\ahivi2012.s3db", "app.sql")
        Reg.SetRegistryKey("ImageDir", DataDir & "Images/")
        Return cDir
    End Function

    ' Makes (or remakes) a SQLite file from one of the shipped SQL files.
    Public Sub NewDatabase(ByVal cFile As String, ByVal cSqlFile As String)
        If IO.File.Exists(cFile) Then IO.File.Delete(cFile)
        Using oConn As New SQLiteConnection("Data Source=" & cFile & ";")
            oConn.Open()
            Using cmd As New SQLiteCommand(IO.File.ReadAllText(DataDir & cSqlFile), oConn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Runs the action on the next form that opens, once it is shown.
    Public Sub OnNextForm(ByVal oAction As Action(Of Form))
        Dim aOpen As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oNew As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso Not aOpen.Contains(f))
                                    If oNew Is Nothing Then Exit Sub
                                    oTimer.Stop()
                                    oAction(oNew)
                                End Sub
        oTimer.Start()
    End Sub

    ' Runs a under the culture named, e.g. de-DE, which writes 2.5 as "2,5".
    Public Sub InCulture(ByVal cName As String, ByVal a As Action)
        Dim oOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(cName)
        Try : a() : Finally : Threading.Thread.CurrentThread.CurrentCulture = oOld : End Try
    End Sub

    ' Runs xdotool once for each command under Xvfb, e.g. "key Return".
    Public Sub Xdo(ByVal ParamArray aCommands() As String)
        For Each cCommand In aCommands
            Diagnostics.Process.Start("xdotool", cCommand).WaitForExit()
        Next
    End Sub

    ' The same, once the form's window has the X focus.
    Public Sub XdoOn(ByVal f As Form, ByVal ParamArray aCommands() As String)
        Xdo("windowfocus --sync " & f.Handle.ToString)
        Xdo(aCommands)
    End Sub

    ' Shows f modally, gives its window the X focus, then runs one step a tick; closes it a tick after the last.
    Public Sub ShowSteps(ByVal f As Form, ByVal ParamArray aSteps() As Action)
        Dim n As Integer = -1, oErr As Exception = Nothing
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               If Not f.Visible Then Exit Sub
                               Try
                                   If n < 0 Then
                                       XdoOn(f)
                                   ElseIf n < aSteps.Length Then
                                       aSteps(n)()
                                   Else
                                       t.Stop() : f.Close()
                                   End If
                               Catch ex As Exception
                                   oErr = ex : t.Stop() : f.Close()
                               End Try
                               n += 1
                           End Sub
        t.Start()
        f.ShowDialog()
        t.Stop()
        If oErr IsNot Nothing Then Throw oErr
    End Sub

    ' Runs the action on the next dialog; a failure, or the dialog still open 3 s later, closes it
    ' and Rethrow throws it.
    Private Failure As Exception
    Public Sub OnDialog(ByVal a As Action(Of Form))
        Failure = Nothing
        TestSetup.OnNextForm(Sub(f)
                                 Try : a(f) : Catch ex As Exception : Failure = ex : f.Close() : End Try
                                 Dim t As New Timer With {.Interval = 3000, .Enabled = True}
                                 AddHandler t.Tick, Sub()
                                                        t.Stop()
                                                        If f.Visible Then Failure = New Exception(f.Text & " left open") : f.Close()
                                                    End Sub
                             End Sub)
    End Sub
    Public Sub Rethrow()
        If Failure IsNot Nothing Then Throw Failure
    End Sub
End Module
