Imports System.IO
Imports Xunit

''' <summary>Starting the library: init and its DSN branches, the shared connection, caller SQL, version.</summary>
Public Class StartTests
    ''' <summary>
    ''' xUnit builds a new instance for every fact, so each test begins from a fresh
    ''' Library.Install() and no Init, DSN or ini file carries over from another test.
    ''' </summary>
    Public Sub New()
        Library.Install()
    End Sub

    <Fact>
    Public Sub Init_WithoutDsn_CopiesModelAndRegistersAccessDsn()
        ' With no ini files written, Init falls back to the FENDEVO DSN on a file database, copies
        ' the model to GPath\DB\FENDEVO.MDB and registers the DSN so that GetDSN can find it.
        Assert.True(GGDta.Init())
        Assert.Equal("FENDEVO", GGDta.DSN)
        Assert.True(GGDta.IsConnected)
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.DBFile, GGDta.BaseType)
        Assert.True(File.Exists(Path.Combine(GPath, "DB", "FENDEVO.MDB")))
        Assert.NotNull(GBasic.GDsn.GetDSN("FENDEVO"))
    End Sub

    <Fact>
    Public Sub Init_UsesTheRegisteredDsnOfTheIniFile()
        ' FENDEVO.ini maps FENDEVO to MYDSN and ODBC.ini points MYDSN at this file, so Init
        ' connects to own.db instead of copying the model.
        Dim file = Path.Combine(GPath, "DB", "own.db")
        Library.CreateDatabase(file)
        WriteIni("FENDEVO.ini", "[Database]", "FENDEVO=MYDSN")
        WriteIni("ODBC.ini", "[MYDSN]", "Driver=Access", "DBQ=" & file)
        Assert.True(GGDta.Init())
        Assert.Equal("MYDSN", GGDta.DSN)
        ' The insert only succeeds if the connection reaches the database built by CreateDatabase,
        ' which has the Counter table.
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Counter (CKey, CValue) VALUES ('k', 1)"))
        Assert.False(IO.File.Exists(Path.Combine(GPath, "DB", "FENDEVO.MDB")))
    End Sub

    <Fact>
    Public Sub Init_SiteProfileWithSqlServer_RegistersSqlServerDsn()
        ' The database is created under the name built from server SRV1 and FENDEVO, so the SQL
        ' Server DSN chosen by the enabled profile has a Counter table to insert into.
        Library.CreateDatabase(Path.Combine(GPath, "DB", "SRV1.FENDEVO.sqlite"))
        WriteIni("GData.ini", "[Site]", "Profile=P1", "[Profile P1]", "SQLSERVER_FENDEVO=SRV1", "SQLSERVER_FENDEVO.Enabled=1")
        Assert.True(GGDta.Init())
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.ESQLServer, GGDta.BaseType)
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Counter (CKey, CValue) VALUES ('k', 1)"))
    End Sub

    <Fact>
    Public Sub Init_SiteProfileWithoutSqlServer_CopiesModelForAccessDsn()
        ' The same profile with Enabled=0 ignores the server entry and falls back to the copied
        ' file model.
        WriteIni("GData.ini", "[Site]", "Profile=P1", "[Profile P1]", "SQLSERVER_FENDEVO=SRV1", "SQLSERVER_FENDEVO.Enabled=0")
        Assert.True(GGDta.Init())
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.DBFile, GGDta.BaseType)
        Assert.True(File.Exists(Path.Combine(GPath, "DB", "FendeVo.mdb")))
    End Sub

    <Fact>
    Public Sub Init_WithoutMessageFile_FailsFatal()
        ' Without this message database, Init returns False and records a FATAL error whose text
        ' ends with the DSN name.
        File.Delete(Path.Combine(G7Path, "Message", "GMGDTA.mdb"))
        Assert.False(GGDta.Init())
        Assert.Equal(GBasic.GDeclaration.EErrorLevel.FATAL, LastError.Level)
        Assert.EndsWith(" FENDEVO", LastError.message.Message)
    End Sub

    <Fact>
    Public Sub Init_WithoutPaths_Fails()
        ' Clearing GPATH leaves Init without its base path, and Init reports that by returning
        ' False rather than throwing.
        Environment.SetEnvironmentVariable("GPATH", Nothing)
        Assert.False(GGDta.Init())
    End Sub

    <Fact>
    Public Sub InitFromWebService_NamedAndDefaultDsn()
        Assert.True(GGDta.InitFromWebService("WEB"))
        Assert.Equal("WEB", GGDta.DSN)
        Assert.True(GGDta.IsConnected)
        ' Reinstalling between the two calls resets the state, so the empty name is checked on its
        ' own and falls back to FENDEVO.
        Library.Install()
        Assert.True(GGDta.InitFromWebService(""))
        Assert.Equal("FENDEVO", GGDta.DSN)
    End Sub

    <Fact>
    Public Sub Connection_DisconnectReconnectAndCallerOwnConnection()
        Assert.True(GGDta.Init())
        GGDta.SetManageOfflineMode(True)
        GGDta.DisconnectDB()
        Assert.False(GGDta.IsConnected)
        GGDta.SetManageOfflineMode(True)
        Assert.True(GGDta.ConnectDB())
        Assert.True(GGDta.IsConnected)
        ' A GMDB passed in by the caller is connected on its own and does not replace the shared
        ' connection.
        Dim own As New GBasic.GMDB
        Assert.True(GGDta.ConnectDB(own))
        Assert.True(own.IsConnected)
    End Sub

    <Fact>
    Public Sub CallerSql_QueriesAndTransactions()
        Assert.True(GGDta.Init())
        Assert.True(GGDta.BeginTransaction())
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Counter (CKey, CValue) VALUES ('gone', 1)"))
        ' EndTransaction(False) rolls the insert back and returns False, so the 'gone' row never
        ' persists.
        Assert.False(GGDta.EndTransaction(False))
        Assert.True(GGDta.BeginTransaction())
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Counter (CKey, CValue) VALUES ('kept', 2)"))
        Assert.True(GGDta.EndTransaction(True))
        Dim rs As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        ' After one rollback and one commit, exactly one row is left: 'kept' with 2.
        Assert.True(GGDta.ExecuteQueryWithResult("SELECT CKey, CValue FROM Counter", rs, nbr))
        Assert.Equal(1, nbr)
        Assert.Equal(Of Object)("kept", rs.rdoColumns("CKey").Value)
        Assert.Equal(Of Object)(2, rs.rdoColumns("CValue").Value)
        ' The NoNbr variant reuses rs, and EOF confirms the rolled-back row is absent.
        Assert.True(GGDta.ExecuteQueryWithResultNoNbr("SELECT CKey FROM Counter WHERE CKey='gone'", rs))
        Assert.True(rs.EOF)
        ' Invalid SQL is reported through a False result rather than an exception.
        Assert.False(GGDta.ExecuteQuery("INSERT INTO NoSuchTable VALUES (1)"))
    End Sub

    <Fact>
    Public Sub GetVersion_ReadsVersionRowOrFallsBack()
        Assert.True(GGDta.Init())
        Dim mdb As New GBasic.GMDB
        Assert.True(GGDta.ConnectDB(mdb))
        ' The version string comes from a row of Ixnorel, and emptying that table gives the fixed
        ' fallback text.
        Assert.Equal("Flexible V1.0", GGDta.GetVersion(mdb))
        Assert.True(mdb.ExecuteQuery("DELETE FROM Ixnorel"))
        Assert.Equal("Flexible (unknown version)", GGDta.GetVersion(mdb))
    End Sub

    <Fact>
    Public Sub DatabaseConfigurator_GivesRegisteredDsnAndNames()
        WriteIni("FENDEVO.ini", "[Database]", "FENDEVO=MYDSN")
        WriteIni("ODBC.ini", "[MYDSN]", "Driver=Access", "DBQ=" & Path.Combine(GPath, "DB", "x.db"))
        Dim configurator = GGDta.GetDatabaseConfigurator()
        ' Repeated calls return the same configurator instance.
        Assert.Same(configurator, GGDta.GetDatabaseConfigurator())
        ' The DSN name is read from the ini mapping written above, whatever the C1 argument.
        Assert.Equal("MYDSN", configurator.GetDSN("C1").Name)
        Assert.Equal("CGDTA.JPA", configurator.ScriptName)
        Assert.Equal("CGDTA.G7", configurator.DataTransfertScriptName)
        Assert.Equal("FENDEVO", configurator.SQLServerDBName("C1"))
        Assert.Equal("FENDEVO", configurator.SQLServerFileName("C1", "S1"))
        Assert.Equal(GBasic.GDeclaration.EDBJob.None, configurator.JobType)
        Assert.False(configurator.HasPhotoPath)
        ' The setter does not keep the value, so PhotoPath stays Nothing, in line with
        ' HasPhotoPath being False.
        configurator.PhotoPath = "x"
        Assert.Null(configurator.PhotoPath)
    End Sub

    <Fact>
    Public Sub CreatePublisher_ForAVersion()
        ' Creating a publisher for version "5.2" reports success through a True result.
        Assert.True(GGDta.CreatePublisher("5.2"))
    End Sub
End Class
