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
        Dim nOpen As Integer = Application.OpenForms.Count
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    If Application.OpenForms.Count <= nOpen Then Exit Sub
                                    oTimer.Stop()
                                    oAction(Application.OpenForms(Application.OpenForms.Count - 1))
                                End Sub
        oTimer.Start()
    End Sub
End Module
