' Settings: getcon's two databases, sysvar through Reg, the registry, sysconfig.xml, sys/sysORA, RecID.
Public Class SettingsTests
    Inherits WithSettings

    ' Points regXML at a config whose database folder does not exist, for the action, then back.
    Private Sub WithMissingDatabase(ByVal oAction As Action)
        ' The old path is kept and put back in Finally, so a failing assert inside oAction still
        ' leaves later tests on the real config.
        Dim cOld As String = regXML.configfile
        regXML.configfile = WorkDir & "missing.xml"
        ' The database element points into a folder that is never created.
        IO.File.WriteAllText(regXML.configfile, "<lanvevel><database>" & WorkDir & "none/db</database></lanvevel>")
        Try
            oAction()
        Finally
            regXML.configfile = cOld
        End Try
    End Sub

    <Fact>
    Public Sub GetconOpensBothDatabasesOrReturnsClosed()
        Using oSys As SQLiteConnection = getcon.GetSyscon(), oApp As SQLiteConnection = getcon.GetConn()
            Assert.Equal(ConnectionState.Open, oSys.State)
            Assert.Equal(ConnectionState.Open, oApp.State)
            Assert.True(CInt(sqlite.GetValue(oSys, "sysvar", "COUNT(*)", "1=1")) > 0)
            ' dmstt holds exactly one row, the counter that RecID reads.
            Assert.Equal(1, CInt(sqlite.GetValue(oApp, "dmstt", "COUNT(*)", "1=1")))
        End Using
        WithMissingDatabase(Sub()
                                ' A connection that can't open comes back Closed instead of
                                ' throwing.
                                Assert.Equal(ConnectionState.Closed, getcon.GetSyscon().State)
                                Assert.Equal(ConnectionState.Closed, getcon.GetConn().State)
                            End Sub)
    End Sub

    <Fact>
    Public Sub RegGetsAndSetsSysvar()
        Dim cOld As Object = Reg.GetRegistryKey("cldFont")
        Assert.Equal("Tahoma", cOld)
        Try
            ' The name is found after trimming and regardless of case, and the quote in the value
            ' is stored intact.
            Reg.SetRegistryKey(" cldfont ", "O'Font")
            Assert.Equal("O'Font", Reg.GetRegistryKey("CLDFONT"))
        Finally
            Reg.SetRegistryKey("cldFont", cOld)
        End Try
        Reg.SetRegistryKey("NoSuchName", "x")
        ' Setting a name that isn't stored adds nothing, so reading it gives Nothing.
        Assert.Null(Reg.GetRegistryKey("NoSuchName"))
        ' When the database can't open, a read gives "" instead of Nothing.
        WithMissingDatabase(Sub() Assert.Equal("", Reg.GetRegistryKey("version")))
    End Sub

    <Fact>
    Public Sub RegistryKeysOnMono()
        Try
            ' With False as the second argument DeleteSubKeyTree does not throw when the key is
            ' absent, so both keys can be cleared before the test and again after it.
            Registry.LocalMachine.DeleteSubKeyTree("Software\hgsale2011", False)
            Registry.CurrentUser.DeleteSubKeyTree("Software\hg2010", False)
            ' A value that is absent reads as "" for these names but as Nothing for Other, checked
            ' below.
            Assert.Equal("", Reg.GetRegistryKey_Old("configfile"))
            Assert.Equal("", regORA.GetRegistryKey("Host"))
            Reg.SetRegistryKey_Old("configfile", "a.xml")
            regORA.SetRegistryKey("Host", "localhost")
            Assert.Equal("a.xml", Reg.GetRegistryKey_Old("configfile"))
            Assert.Equal("localhost", regORA.GetRegistryKey("Host"))
            Assert.Null(Reg.GetRegistryKey_Old("Other"))
            ' The Create calls keep values that are already stored.
            Reg.CreateRegistryKey_Old()
            regORA.CreateRegistryKey()
            Assert.Equal("a.xml", Reg.GetRegistryKey_Old("configfile"))
            Assert.Equal("localhost", regORA.GetRegistryKey("Host"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("Software\hgsale2011", False)
            Registry.CurrentUser.DeleteSubKeyTree("Software\hg2010", False)
        End Try
    End Sub

    <Fact>
    Public Sub RegXMLEditsElements()
        Dim cOld As String = regXML.configfile
        regXML.configfile = WorkDir & "edit.xml"
        Try
            Assert.False(regXML.Check_File_Exist())
            Assert.True(regXML.CreateXML())
            Assert.True(regXML.Check_File_Exist())
            ' A missing element reads as the text "NULL", not as Nothing.
            Assert.Equal("NULL", regXML.Get_XML_Element("server"))
            Assert.False(regXML.Check_Exist_XML_Element("server"))
            Assert.True(regXML.Insert_XML_Element("server", "a"))
            Assert.True(regXML.Check_Exist_XML_Element("server"))
            Assert.Equal("a", regXML.Get_XML_Element("server"))
            Assert.True(regXML.Set_XML_Element("server", "b"))
            Assert.Equal("b", regXML.Get_XML_Element("server"))
            Assert.True(regXML.Delete_XML_Element("server"))
            Assert.False(regXML.Check_Exist_XML_Element("server"))
        Finally
            regXML.configfile = cOld
        End Try
    End Sub

    ' Both tables get rows of each type (and one of an unknown type); each loader fills its Collection.
    Private Sub CheckInit(ByVal fOptions As Action(Of SQLiteConnection, Collection), ByVal fVar As Action(Of SQLiteConnection, Collection))
        Dim cFile As String = WorkDir & "typed.s3db"
        TestSetup.NewDatabase(cFile, "system.sql")
        Using oConn As New SQLiteConnection("Data Source=" & cFile & ";")
            oConn.Open()
            For Each cTable As String In {"options", "sysvar"}
                ' Each row holds a name, a value and a type: N values are trimmed and parsed, D
                ' values become dates, L values 1 and 0 become True and False, and the unknown
                ' type X is skipped.
                For Each aRow As String() In {({"xn", " 12.5 ", "N"}), ({"xd", "2024-01-31", "D"}), ({"xl", "1", "L"}), ({"xf", "0", "L"}), ({"xx", "1", "X"})}
                    Using cmd As New SQLiteCommand("INSERT INTO " & cTable & " (Name, Val, Type) VALUES (@n, @v, @t)", oConn)
                        cmd.Parameters.AddWithValue("n", aRow(0))
                        cmd.Parameters.AddWithValue("v", aRow(1))
                        cmd.Parameters.AddWithValue("t", aRow(2))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
            Dim oOptions As New Collection, oVar As New Collection
            fOptions(oConn, oOptions)
            fVar(oConn, oVar)
            ' These keys come from rows that system.sql already holds. Collection keys ignore
            ' case, so xn is found under XN.
            Assert.Equal("01", oOptions("M_WRKSTATION"))
            Assert.Equal("nordanix", oVar("VERSION"))
            For Each oColl As Collection In {oOptions, oVar}
                Assert.Equal(12.5, oColl("XN"))
                Assert.Equal(New Date(2024, 1, 31), oColl("XD"))
                Assert.Equal(True, oColl("XL"))
                Assert.Equal(False, oColl("XF"))
                Assert.False(oColl.Contains("XX"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SysLoadsTypedOptionsAndVars()
        CheckInit(AddressOf sys.InitOptions, AddressOf sys.InitVar)
    End Sub

    <Fact>
    Public Sub SysORALoadsTypedOptionsAndVars()
        CheckInit(AddressOf sysORA.InitOptions, AddressOf sysORA.InitVar)
    End Sub

    <Fact>
    Public Sub GetRecIDNumbersVouchers()
        Dim oOptions As New Collection
        Using oSys As SQLiteConnection = getcon.GetSyscon(), oApp As SQLiteConnection = getcon.GetConn()
            sys.InitOptions(oSys, oOptions)
            ' The counter is read first, so the expected ids follow from it: with 41 stored, the
            ' first id is 01000000042PN and the counter is left at 42.
            Dim nLast As Double = CDbl(sqlite.GetValue(oApp, "dmstt", "RecNumber", "1=1"))
            Dim cFirst As String = RecID.GetRecID(oSys, oApp, oOptions, " pn ")
            Assert.Equal("01" & (nLast + 1).ToString("000000000") & "PN", cFirst)
            Assert.Equal(nLast + 1, CDbl(sqlite.GetValue(oApp, "dmstt", "RecNumber", "1=1")))
            Assert.Equal("01" & (nLast + 2).ToString("000000000") & "PN", RecID.GetRecID(oSys, oApp, oOptions, "PN"))
        End Using
    End Sub
End Class
