Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the installer's part for each test: a new data folder (GPATH) and install folder (G7PATH),
''' the model database made from the shipped schema, the message file; then the library starts
''' as a caller starts it. The library keeps its init state in shared fields, so they are cleared
''' first: each test starts a fresh library on a fresh database.
''' </summary>
Public Module Library
    Public GPath As String
    Public G7Path As String

    Public Sub Install()
        Dim root = Path.Combine(Path.GetTempPath(), "fendevo-" & Guid.NewGuid().ToString("N"))
        GPath = Path.Combine(root, "g")
        G7Path = Path.Combine(root, "g7")
        Directory.CreateDirectory(Path.Combine(GPath, "INI"))
        Directory.CreateDirectory(Path.Combine(GPath, "DB"))
        Directory.CreateDirectory(Path.Combine(G7Path, "Message"))
        CreateDatabase(Path.Combine(G7Path, "ModelDB", "FendeVo.mdb"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Message", "GMGDTA.mdb"), Path.Combine(G7Path, "Message", "GMGDTA.mdb"))
        Environment.SetEnvironmentVariable("GPATH", GPath)
        Environment.SetEnvironmentVariable("G7PATH", G7Path)
        GGDta.DisconnectDB()
        For Each fieldName In {"_bInit", "_bInitBase", "_bInitFromWebService", "_DSN"}
            GetType(GGDta).GetField(fieldName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        GDataProxy.Reset()
        ' As in a new process, GGDta reads the library's message object (its constructor binds
        ' them); an earlier test's InitFromWebService gave GGDta one of its own.
        Dim rebind As New GGDta()
    End Sub

    ''' <summary>Installs, then starts the library with GGDta.Init.</summary>
    Public Sub Start()
        Install()
        Assert.True(GGDta.Init())
    End Sub

    ''' <summary>
    ''' Installs, then starts the library on an SQL Server DSN: the current cash desk's site profile
    ''' names server SRV1, whose database is made from the schema first.
    ''' </summary>
    Public Sub StartOnSqlServer()
        Install()
        CreateDatabase(Path.Combine(GPath, "DB", "SRV1.FENDEVO.sqlite"))
        WriteIni("GData.ini", "[Site]", "Profile=P1", "[Profile P1]", "SQLSERVER_FENDEVO=SRV1", "SQLSERVER_FENDEVO.Enabled=1")
        Assert.True(GGDta.Init())
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.ESQLServer, GGDta.BaseType)
    End Sub

    ''' <summary>A caller's own connection, on the library's DSN.</summary>
    Public Function OwnConnection() As GBasic.GMDB
        Dim mdb As New GBasic.GMDB
        Assert.True(GGDta.ConnectDB(mdb))
        Return mdb
    End Function

    Public Sub CreateDatabase(file As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using connection As New SqliteConnection("Data Source=" & file)
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ModelDB", "FENDEVO.sql"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Writes a plain INI file under GPATH\INI.</summary>
    Public Sub WriteIni(name As String, ParamArray lines As String())
        File.WriteAllLines(Path.Combine(GPath, "INI", name), lines)
    End Sub

    ''' <summary>The library's error context, GB.Error.</summary>
    Public ReadOnly Property LastError As GBasic.GError
        Get
            Return New GBasic.GBGlobal().GB.Error
        End Get
    End Property

    Public Function S(value As String) As GBasic.GBString
        Return New GBasic.GBString(value)
    End Function
End Module
