' Stand-in for GBasic.GDsn, an ODBC data source. The DSNs are kept in GPATH\INI\ODBC.ini, one
' section per name: Driver=Access with DBQ=<database file>, or Driver=SQLServer with Server= and
' Database=. An SQL Server database is kept in the SQLite file GPATH\DB\<server>.<database>.sqlite.
Namespace GBasic
    Public Class GDsn
        Private Const AccessDriver As String = "Access"
        Private Const SQLServerDriver As String = "SQLServer"

        Public Property Name As String
        Private _driver As String
        Private _dbq As String
        Private _server As String
        Private _database As String

        Private Shared Function Store() As GConfig
            Return New GConfig(New GBGlobal().GB.GPath & "\INI\ODBC.ini")
        End Function

        Public Function Find(dsnName As String) As Boolean
            Dim keys = Store().ReadSection(dsnName)
            If keys Is Nothing Then Return False
            Name = dsnName
            keys.TryGetValue("Driver", _driver)
            keys.TryGetValue("DBQ", _dbq)
            keys.TryGetValue("Server", _server)
            keys.TryGetValue("Database", _database)
            Return True
        End Function

        Public Shared Function GetDSN(dsnName As String) As GDsn
            Dim dsn As New GDsn
            Return If(dsn.Find(dsnName), dsn, Nothing)
        End Function

        Public Sub InitAccess(dsnName As String, mdbPath As String)
            Name = dsnName
            _driver = AccessDriver
            _dbq = mdbPath
        End Sub

        Public Shared Function MakeDsnAccess(dsnName As String, mdbPath As String) As GDsn
            Dim dsn As New GDsn
            dsn.InitAccess(dsnName, mdbPath)
            Return dsn
        End Function

        Public Shared Function MakeDsnSQLServer(dsnName As String, server As String, database As String) As GDsn
            Return New GDsn With {.Name = dsnName, ._driver = SQLServerDriver, ._server = server, ._database = database}
        End Function

        ''' <summary>Registers a new DSN; False when one of this name exists.</summary>
        Public Function AddNew() As Boolean
            If New GDsn().Find(Name) Then Return False
            Return Save(False)
        End Function

        ''' <summary>Registers the DSN, replacing one of the same name.</summary>
        Public Function Save(flag As Boolean) As Boolean
            If String.IsNullOrEmpty(Name) Then Return False
            Dim ini = Store()
            Dim ok = ini.WriteString(Name, "Driver", _driver)
            If _driver = AccessDriver Then
                ok = ok AndAlso ini.WriteString(Name, "DBQ", _dbq)
            Else
                ok = ok AndAlso ini.WriteString(Name, "Server", _server) AndAlso ini.WriteString(Name, "Database", _database)
            End If
            Return ok
        End Function

        Friend ReadOnly Property BaseType As GDeclaration.EDBDriverType
            Get
                Return If(_driver = SQLServerDriver, GDeclaration.EDBDriverType.ESQLServer, GDeclaration.EDBDriverType.DBFile)
            End Get
        End Property

        Friend ReadOnly Property DatabaseFile As String
            Get
                If _driver = SQLServerDriver Then
                    Dim fileName = String.Join("_", (_server & "." & _database).Split(IO.Path.GetInvalidFileNameChars()))
                    Return GBPath.Resolve(New GBGlobal().GB.GPath & "\DB\" & fileName & ".sqlite")
                End If
                Return GBPath.Resolve(_dbq)
            End Get
        End Property
    End Class
End Namespace
