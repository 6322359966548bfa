''' <summary>
''' Sets up the shared database connection and exposes query, transaction and lookup helpers over
''' it. Init and InitFromWebService each run InitBase, which loads GB. Outside the web service path,
''' InitBase also reads the DSN name, loads GD and GDev, and registers a SQL Server or Access DSN
''' from the current cash desk's site profile. InitDB then makes sure the DSN exists, and ConnectDB
''' replaces GGlobal.MDB. Each stage sets its flag only on success, so a failed call can be retried.
''' Helpers without a GMDB argument use whatever GGlobal.MDB holds. The nested GDatabaseManager
''' serves the same DSN through IDatabaseConfigurator.
''' </summary>
Public Class GGDta
    ''' <summary>
    ''' The constructor copies GGlobal.MMessage here. InitFromWebService replaces it with a fresh
    ''' instance. Init calls Init on whichever instance is present, so the constructor must already
    ''' have run.
    ''' </summary>
    Public Shared MMessage As GBasic.GMMessage
    ''' <summary>
    ''' DSN name shared by InitBase, InitDB, both ConnectDB overloads and GDatabaseManager. It is
    ''' set from the INI file on the standard path, or from InitFromWebService's argument.
    ''' </summary>
    Private Shared _DSN As String

    Private Shared _trace As New GBasicCS.GTrace(GBasicCS.TraceSourceEnum.DEVICE)
    ''' <summary>
    ''' Created on the first GetDatabaseConfigurator call and reused afterwards.
    ''' </summary>
    Private Shared _databaseManager As GDatabaseManager

#Region "INIT"
    ''' <summary>
    ''' Registers this instance as GGlobal.GIDTA, so the module and the class refer to the same
    ''' object.
    ''' </summary>
    Public Sub New()
        GGlobal.GIDTA = Me
        MMessage = GGlobal.MMessage
    End Sub

    ''' <summary>
    ''' The first call creates the manager, and later calls return that same instance.
    ''' </summary>
    Public Shared Function GetDatabaseConfigurator() As GBasic.IDatabaseConfigurator
        If _databaseManager Is Nothing Then
            _databaseManager = New GDatabaseManager()
        End If
        Return _databaseManager
    End Function

    ''' <summary>
    ''' A new GConfig is built on every read, so each access reopens GPath\INI\FENDEVO.ini and nothing
    ''' is cached. GB must be loaded first because the path comes from GB.GPath.
    ''' </summary>
    Private Shared ReadOnly Property Config() As GBasic.GConfig
        Get
            Return New GBasic.GConfig(GGlobal.GBasicGBGlobal_definst.GB.GPath & "\INI\FENDEVO.ini")
        End Get
    End Property

    ''' <summary>
    ''' With no GMDB, returning Nothing from an enum-typed property gives the enum's default value,
    ''' zero, not a null.
    ''' </summary>
    Public Shared ReadOnly Property BaseType() As GBasic.GDeclaration.EDBDriverType
        Get
            If (GGlobal.MDB IsNot Nothing) Then
                Return GGlobal.MDB.BaseType
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' One fixed database name, used both for the SQL Server DSN below and by GDatabaseManager's
    ''' two name properties.
    ''' </summary>
    Private Shared ReadOnly Property SQLServerDBName() As String
        Get
            Return "FENDEVO"
        End Get
    End Property

    Public Shared ReadOnly Property DSN() As String
        Get
            Return _DSN
        End Get
    End Property

    Private Shared _bInitBase As Boolean
    ''' <summary>
    ''' Shared first stage of both Init and InitFromWebService, guarded by _bInitBase. When either
    ''' entry point succeeds here, the other skips this stage entirely, whichever initFromWebService
    ''' value it passes.
    ''' </summary>
    Private Shared Function InitBase(initFromWebService As Boolean) As Boolean
        If _bInitBase Then
            Return True
        End If

        ' Set before the branch, so GGlobal.Error is available on the web service path too, where
        ' GD and GDev are not loaded.
        GGlobal.Error = GGlobal.GBasicGBGlobal_definst.GB.Error

        '   LOAD GB
        If initFromWebService Then
            ' The web service path loads only GB. The INI read, GD, GDev and DSN registration are
            ' skipped, and _DSN keeps the value InitFromWebService set.
            If Not GGlobal.GBasicGBGlobal_definst.GB.InitFromWebService Then
                Return False
            End If
        Else
            If Not GGlobal.GBasicGBGlobal_definst.GB.Init(True) Then
                Return False
            End If
            '	GET DSN
            Config.ReadString("Database", "FENDEVO", "FENDEVO", _DSN, False)

            '	LOAD VARIABLES GLOBALES
            GGlobal.GD = New GData.GDGlobal().GD
            ' Any of these loaders failing returns with _bInitBase still False, so the next call
            ' repeats the whole sequence from GB.Init.
            If Not GGlobal.GD.Init Then
                Return False
            End If

            If Not GGlobal.GDeviceGDevGlobal_definst.GDev.Init Then
                Return False
            End If

            '	SET DSN
            Dim profile As GData.GSiteProfile
            ' When the current cash desk has no profile, no DSN is saved here. InitDB then relies
            ' on a DSN named _DSN already being registered, or creates an Access one.
            profile = GData.GSiteProfile.FindProfileOfCurrentCashDesk()
            If Not profile Is Nothing Then
                Dim item As GData.GSiteProfileItem
                item = profile.FindItem(GData.GDeclaration.EDatabaseDescriptor.SQLSERVER_FENDEVO)
                ' An enabled SQL Server descriptor points the DSN at item.ServerName with database
                ' FENDEVO. Otherwise the DSN targets the local Access file.
                If Not item Is Nothing AndAlso item.Enabled Then
                    ' The DSN is saved under the name in _DSN, pointing at item.ServerName and the
                    ' fixed database name from SQLServerDBName.
                    If Not GBasic.GDsn.MakeDsnSQLServer(_DSN, item.ServerName, SQLServerDBName).Save(False) Then
                        Return False
                    End If
                Else
                    Dim filename, path, dbpath As String
                    filename = "FendeVo.mdb"
                    ' Source is the model copy under G7Path\ModelDB, and target is the working
                    ' copy under GPath\DB.
                    path = IO.Path.Combine(GGlobal.GBasicGBGlobal_definst.GB.G7Path, "ModelDB", filename)
                    dbpath = IO.Path.Combine(GGlobal.GBasicGBGlobal_definst.GB.GPath, "DB", filename)
                    ' Copies the model only when the working file is absent, so an existing
                    ' database is never overwritten. If the model is also missing, File.Copy
                    ' throws instead of returning False.
                    If Not IO.File.Exists(dbpath) Then
                        IO.File.Copy(path, dbpath)
                    End If
                    If Not GBasic.GDsn.MakeDsnAccess(_DSN, dbpath).Save(False) Then
                        Return False
                    End If
                End If
            End If
        End If
        ' Reached only after every step of the chosen branch has succeeded.
        _bInitBase = True
        Return True
    End Function

    ''' <summary>
    ''' A null or empty DSN falls back to "FENDEVO", the same default name used when reading the INI
    ''' file.
    ''' </summary>
    Public Shared Function InitFromWebService(DSN As String) As Boolean
        ' Once this has succeeded, later calls return True without applying a new DSN argument.
        If _bInitFromWebService Then
            Return True
        End If

        If String.IsNullOrEmpty(DSN) Then
            _DSN = "FENDEVO"
        Else
            _DSN = DSN
        End If
        ' Replaces the instance copied by the constructor. This path never calls Init on it,
        ' unlike Init's message step.
        GGDta.MMessage = New GBasic.GMMessage()

        If Not InitBase(True) Then
            Return False
        End If

        If Not InitDB() Then
            Return False
        End If

        _bInitFromWebService = True
        Return True
    End Function

    ''' <summary>
    ''' Kept separate from _bInit, so Init after InitFromWebService still runs its message step and
    ''' InitDB. InitBase's own flag stops GB from loading twice.
    ''' </summary>
    Private Shared _bInitFromWebService As Boolean
    Public Shared Function Init() As Boolean
        If _bInit Then
            Return True
        End If

        If Not InitBase(False) Then
            Return False
        End If

        ' GUEST FILES
        Config.ReadString("Database", "Message", "Message\GMGDTA.mdb", GGlobal.PathFile, False)
        ' PathFile, read from key Message with default Message\GMGDTA.mdb, is taken relative to
        ' G7Path. A failure is recorded as a FATAL error that names FENDEVO.
        If Not MMessage.Init(GGlobal.GBasicGBGlobal_definst.GB.G7Path & "\" & GGlobal.PathFile) Then
            GGlobal.Error.InitWithString(GBasic.GGBasic.MessageForInit(GBasic.GGBasic.EInitMessages.FILEMISSING) & " FENDEVO", GBasic.GDeclaration.EErrorLevel.FATAL, "GFendevo", System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End If

        ' Connects only after the message file has loaded, so a missing message file leaves no
        ' connection open.
        If Not InitDB() Then
            Return False
        End If

        _bInit = True
        Return True
    End Function

    ''' <summary>
    ''' Set only by Init, after InitBase, the message file and InitDB have all succeeded.
    ''' </summary>
    Private Shared _bInit As Boolean

    Public Shared Function CreatePublisher(version As String) As Boolean
        Return FENDEVOPublisher.CreateDTAPublisher(version)
    End Function

    ''' <summary>
    ''' Makes sure a DSN named DSN is registered, then connects. When none is found, it creates
    ''' GPath\DB, copies the model database if needed and registers an Access DSN. The results of
    ''' the copy and AddNew are replaced by ConnectDB's result, so only the connection outcome is
    ''' returned.
    ''' </summary>
    Private Shared Function InitDB() As Boolean
        Dim dsnEntry As New GBasic.GDsn
        Dim bRet As Boolean = True

        '   TEST SI LE DSN EXISTE
        If bRet Then
            ' A DSN saved by InitBase under this name is found here, so the Access fallback below
            ' is skipped.
            bRet = dsnEntry.Find(GGDta.DSN)
        End If

        If Not bRet Then
            '   IF NO DSN CREATE IT
            GGlobal.GBasicGBGlobal_definst.GB.MakeDirectory("" & GGlobal.GBasicGBGlobal_definst.GB.GPath & "\DB")

            '       COPY FENDEVO.MDB
            If GGlobal.GBasicGBGlobal_definst.GB.ExistFile("" & GGlobal.GBasicGBGlobal_definst.GB.GPath & "\DB\FENDEVO.MDB") = "" Then
                bRet = GGlobal.GBasicGBGlobal_definst.GB.CopyFile("" & GGlobal.GBasicGBGlobal_definst.GB.G7Path & "\ModelDB\FENDEVO.MDB", "" & GGlobal.GBasicGBGlobal_definst.GB.GPath & "\DB\FENDEVO.MDB")
            End If

            ' This is reached only when no DSN of this name is registered. The DSN created here
            ' always targets GPath\DB\FENDEVO.MDB.
            dsnEntry.InitAccess(DSN, GGlobal.GBasicGBGlobal_definst.GB.GPath & "\DB\FENDEVO.MDB")
            bRet = dsnEntry.AddNew
        End If

        bRet = ConnectDB()
        Return bRet
    End Function
#End Region

#Region "DB"
    ''' <summary>
    ''' These pass-throughs call GGlobal.MDB directly. After DisconnectDB sets it to Nothing, they
    ''' throw, unlike MakeQueryUnicode, IsConnected and SetManageOfflineMode, which check for
    ''' Nothing first.
    ''' </summary>
    Public Shared Function ExecuteQueryWithResult(ByRef req As String, ByRef result As GBasic.GMDBResultSet, ByRef nbr As Integer) As Boolean
        Return GGlobal.MDB.ExecuteQueryWithResult(req, result, nbr)
    End Function

    Public Shared Function ExecuteQueryWithResultNoNbr(ByRef req As String, ByRef result As GBasic.GMDBResultSet) As Boolean
        Return GGlobal.MDB.ExecuteQueryWithResultNoNbr(req, result)
    End Function

    Public Shared Function ExecuteQuery(ByRef req As String) As Boolean
        Return GGlobal.MDB.ExecuteQuery(req)
    End Function

    ''' <summary>
    ''' With no connection object, the query is returned unchanged.
    ''' </summary>
    Public Shared Function MakeQueryUnicode(ByVal query As String) As String
        If GGlobal.MDB IsNot Nothing Then
            Return GGlobal.MDB.MakeQueryUnicode(query)
        Else
            Return query
        End If
    End Function

    Public Shared Function BeginTransaction() As Boolean
        Return GGlobal.MDB.BeginTransaction
    End Function

    Public Shared Function EndTransaction(ByRef GCommit As Boolean) As Boolean
        Return GGlobal.MDB.EndTransaction(GCommit)
    End Function

    ''' <summary>
    ''' Clearing the field after Dispose lets the Nothing checks elsewhere tell that no connection
    ''' is held.
    ''' </summary>
    Public Shared Sub DisconnectDB()
        If GGlobal.MDB IsNot Nothing Then
            GGlobal.MDB.Dispose()
            GGlobal.MDB = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Every call disposes GGlobal.MDB and replaces it with a new GMDB that uses the DSN set during
    ''' initialisation.
    ''' </summary>
    Public Shared Function ConnectDB() As Boolean
        ' Releases the previous connection before replacing it. If Init then fails, GGlobal.MDB
        ' holds the new, unconnected GMDB rather than Nothing.
        DisconnectDB()
        GGlobal.MDB = New GBasic.GMDB
        Return GGlobal.MDB.Init(_DSN)
    End Function

    Public Shared Sub SetManageOfflineMode(manageOfflineMode As Boolean)
        If GGlobal.MDB IsNot Nothing Then
            GGlobal.MDB.SetManageOfflineMode(manageOfflineMode)
        End If
    End Sub

    Public Shared ReadOnly Property IsConnected() As Boolean
        Get
            If GGlobal.MDB IsNot Nothing Then
                Return GGlobal.MDB.IsConnected
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Initialises a GMDB owned by the caller with the same DSN, leaving GGlobal.MDB untouched.
    ''' </summary>
    Public Shared Function ConnectDB(mdb As GBasic.GMDB) As Boolean
        Return mdb.Init(_DSN)
    End Function

    ''' <summary>
    ''' In each pair of overloads, the one without a GMDB argument passes GGlobal.MDB to the manager
    ''' in GGlobal.
    ''' </summary>
    Public Shared Function GetPartnerContracts(ByVal CompanyCode As GBasic.GBString) As List(Of GPartnerContract)
        Return GGlobal.MPartnerContract.GetAllFromCompany(CompanyCode, GGlobal.MDB)
    End Function

    Public Shared Function GetPartnerContracts(ByVal CompanyCode As GBasic.GBString, mdb As GBasic.GMDB) As List(Of GPartnerContract)
        Return GGlobal.MPartnerContract.GetAllFromCompany(CompanyCode, mdb)
    End Function

    Public Shared Function GetPartners(ByVal CompanyCode As GBasic.GBString, mdb As GBasic.GMDB) As List(Of GPartner)
        Return GGlobal.MPartner.GetAllFromCompany(CompanyCode, mdb)
    End Function

    Public Shared Function GetPartners(ByVal CompanyCode As GBasic.GBString) As List(Of GPartner)
        Return GGDta.GetPartners(CompanyCode, GGlobal.MDB)
    End Function

    Public Shared Function GetPartners() As List(Of GPartner)
        Return GGlobal.MPartner.GetAll(GGlobal.MDB)
    End Function

    ''' <summary>
    ''' The manager fills a new collection. Its result flag is not checked, so a failed read returns
    ''' an empty collection.
    ''' </summary>
    Public Shared Function GetContracts() As GCollectionGContract
        Dim col As New GCollectionGContract
        GGlobal.MContract.GetAll(GGlobal.MDB, col)
        Return col
    End Function

    Public Shared Function GetContracts(ByVal CompanyCode As GBasic.GBString) As GCollectionGContract
        Dim col As New GCollectionGContract
        GGlobal.MContract.GetAllFromCompany(CompanyCode, GGlobal.MDB, col)
        Return col
    End Function

    Public Shared Function GetAllConfigs(ByVal mdb As GBasic.GMDB) As List(Of GConfig)
        Return GGlobal.MConfig.GetAllConfigs(mdb)
    End Function

    Public Shared Function GetAllConfigs() As List(Of GConfig)
        Return GGDta.GetAllConfigs(GGlobal.MDB)
    End Function

    ''' <summary>
    ''' Returns Nothing when the company has no config. The ByRef overload below creates one
    ''' instead.
    ''' </summary>
    Public Shared Function GetConfig(ByVal CompanyCode As GBasic.GBString, ByVal mdb As GBasic.GMDB) As GConfig
        Dim Config As GConfig = Nothing
        If GGlobal.MConfig.GetConfig(CompanyCode, mdb, Config) Then
            Return Config
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to creating a config when none is found. It inserts the config, attaches every
    ''' device manufacturer that IsDefaultManufacturer accepts and one language derived from
    ''' GB.Language, then saves. When AddNew fails, the defaults are skipped and False is returned.
    ''' </summary>
    Public Shared Function GetConfig(ByVal CompanyCode As GBasic.GBString, ByRef Config As GConfig) As Boolean
        Dim bRet As Boolean = True
        bRet = GGlobal.MConfig.GetConfig(CompanyCode, GGlobal.MDB, Config)
        If Not bRet Then
            Config = New GConfig(CompanyCode.Value)
            bRet = GGlobal.MConfig.AddNew(Config, True)
            If bRet Then
                For Each item As GBasic.GItem In GGlobal.GDeviceGDevGlobal_definst.GDev.MakeItemListManufacturers(False)
                    ' CInt throws if a manufacturer code is not numeric.
                    If GSupportedManufacturer.IsDefaultManufacturer(CInt(item.Code)) Then
                        Config.SupportedManufacturers.Add(New GSupportedManufacturer(CompanyCode, New GBasic.GBString(item.Code), New GBasic.GBString(item.Label)))
                    End If
                Next
                Config.SupportedLanguages.Add(New GSupportedLanguage(CompanyCode, New GData.GDGlobal().GD.GetLanguageFromString(GGlobal.GBasicGBGlobal_definst.GB.Language)))
                bRet = Config.Update(True)
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Reads VersionNumber from the Ixnorel table. For example, 5.2 yields "Flexible V5.2". A
    ''' failed query or an empty table gives the fixed unknown-version text.
    ''' </summary>
    Public Shared Function GetVersion(ByVal mdb As GBasic.GMDB) As String
        Dim res As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer

        If mdb.ExecuteQueryWithResult("SELECT VersionNumber FROM Ixnorel", res, nbr) And nbr > 0 Then
            Dim version As String = String.Format("Flexible V{0}", CStr(res.rdoColumns("VersionNumber").Value))
            res.Close()
            Return version
        End If
        If res IsNot Nothing Then res.Close()

        Return "Flexible (unknown version)"
    End Function

    ''' <summary>
    ''' Checks run in order: partner lookup, then the ELocal shortcut, inventory cash desk lookup,
    ''' the sale check for sale desks, and finally CheckPartnerCashDesk. The first failure logs a
    ''' warning and returns False.
    ''' </summary>
    Public Shared Function ControlCashDesk(ByVal partnerCompanyCode As GBasic.GBString, ByVal partnerCode As GBasic.GBString) As Boolean
        Dim partner As New GPartner
        If Not partner.Find(partnerCompanyCode, partnerCode) Then
            _trace.Print(GBasicCS.TraceLevel.WARNING, "Partner not found")
            Return False
        ElseIf partner.Type = GDeclaration.EPartnerType.ELocal Then
            'correspond au cas du partner ASP, qui n'a pas de caisse
            Return True
        End If

        Dim cashDesk As New GData.GCashDesk
        If Not (GGlobal.GD.FindCashDesk(partner.CashDeskCompanyCode, partner.CashDeskCode, cashDesk)) Then
            _trace.Print(GBasicCS.TraceLevel.WARNING, "Cash desk not found in inventory")
            Return False
        End If

        ' Only desks whose Sale flag is set go through CheckSaleCashDesk. Such a desk passes this
        ' step only when exactly one 370WebCashDesk row has its code as CashDeskId.
        If cashDesk.Sale.Value AndAlso Not CheckSaleCashDesk(cashDesk.CompanyCode, cashDesk.Code) Then
            _trace.Print(GBasicCS.TraceLevel.WARNING, "Cash desk must not have sale right")
            Return False
        End If

        Return CheckPartnerCashDesk(cashDesk.CompanyCode, cashDesk.Code)
    End Function

    Private Shared Function CheckSaleCashDesk(ByVal CashDeskCompany As GBasic.GBString, ByVal CashDeskCode As GBasic.GBString) As Boolean
        ' VBtoSQLEgal is appended directly after the column name, so it supplies the comparison as
        ' well as the value.
        Dim req As String = "SELECT * FROM [370WebCashDesk] WHERE CompanyCode" & CashDeskCompany.VBtoSQLEgal
        req += " AND CashDeskId" & CashDeskCode.VBtoSQLEgal

        Dim res As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        ' Exactly one matching row gives True. Zero, several, or a failed query give False.
        If GGlobal.MDB.ExecuteQueryWithResult(req, res, nbr) Then
            res.Close()
            If nbr = 1 Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Two conditions must hold. The desk code must appear as TicketSellerId in 370WebCashDesk, and
    ''' exactly one Partner row must use this desk. A failed first query does not stop the check;
    ''' only a successful query with zero rows does.
    ''' </summary>
    Private Shared Function CheckPartnerCashDesk(ByVal CashDeskCompany As GBasic.GBString, ByVal CashDeskCode As GBasic.GBString) As Boolean
        Dim req As String = "SELECT * FROM [370WebCashDesk] WHERE CompanyCode" & CashDeskCompany.VBtoSQLEgal
        req += " AND TicketSellerId" & CashDeskCode.VBtoSQLEgal

        Dim res As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        If GGlobal.MDB.ExecuteQueryWithResult(req, res, nbr) AndAlso (nbr = 0) Then
            _trace.Print(GBasicCS.TraceLevel.WARNING, "Cash desk not found in access control system")
            res.Close()
            Return False
        End If

        If res IsNot Nothing Then res.Close()

        ' res and nbr are reused for the second query. Zero or several partner rows both fail with
        ' the same warning.
        req = "SELECT * FROM Partner WHERE CashDeskCompanyCode" & CashDeskCompany.VBtoSQLEgal
        req += " AND CashDeskCode" & CashDeskCode.VBtoSQLEgal
        If GGlobal.MDB.ExecuteQueryWithResult(req, res, nbr) AndAlso (nbr = 1) Then
            res.Close()
            Return True
        Else
            If res IsNot Nothing Then res.Close()
            _trace.Print(GBasicCS.TraceLevel.WARNING, "Cash desk is already assigned to another partner")
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' The order, contact and order item helpers below delegate to the managers in GGlobal. Those
    ''' without a GMDB argument leave the choice of connection to the manager.
    ''' </summary>
    Public Shared Function GetIntegratedOrder(ByVal companyCode As GBasic.GBString, ByVal startDate As GBasic.GBDate, ByVal endDate As GBasic.GBDate) As List(Of IntegrationOrder)
        Return GGlobal.MOrder.GetIntegratedOrder(companyCode, startDate, endDate)
    End Function

    Public Shared Function ResetSales(ByVal CompanyCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MOrder.DeleteAll(CompanyCode, GCommit)
    End Function

    Public Shared Function GetAllB2C(ByVal companyCode As GBasic.GBString) As List(Of GB2CContact)
        Return GGlobal.MContact.GetAllB2CContact(companyCode)
    End Function

    Public Shared Function DeleteOrder(ByVal OrderInternalRef As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MOrder.DeleteOrder(OrderInternalRef, GCommit)
    End Function

    Public Shared Function GetLastContactID(ByVal CompanyCode As GBasic.GBString, ByVal CashDeskCode As GBasic.GBString, ByVal mdb As GBasic.GMDB) As Long
        Return GGlobal.MContact.GetLastContactID(CompanyCode, CashDeskCode, mdb)
    End Function

    Public Shared Function GetACPermissionSerialNumber(ByVal permissionSerialNumber As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef ACPermissionSerialNumber As String) As Boolean
        Return GGlobal.MOrderItem.GetACPermissionSerialNumber(permissionSerialNumber, mdb, ACPermissionSerialNumber)
    End Function

    Public Shared Function GetPermissionSerialNumber(ByVal ACPermissionSerialNumber As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef PermissionSerialNumber As String) As Boolean
        Return GGlobal.MOrderItem.GetPermissionSerialNumber(ACPermissionSerialNumber, mdb, PermissionSerialNumber)
    End Function

    ''' <summary>
    ''' A single FENDEVO database serves every company and season, so CompanyCode and SeasonCode are
    ''' ignored.
    ''' </summary>
    Private Class GDatabaseManager
        Implements GBasic.IDatabaseConfigurator

        ''' <summary>
        ''' The result is whatever GDsn.GetDSN returns for the chosen name. A failed InitBase gives
        ''' Nothing.
        ''' </summary>
        Public Function GetDSN(CompanyCode As String) As GBasic.GDsn Implements GBasic.IDatabaseConfigurator.GetDSN
            ' Uses the non web service initialisation. If _DSN is still empty afterwards, the name
            ' is read from the INI file, defaulting to "FENDEVO".
            If Not GGDta.InitBase(False) Then Return Nothing

            Dim dsnName As String = GGDta._DSN
            If String.IsNullOrEmpty(dsnName) Then
                ' Reads the same INI file and key as InitBase, but into a local, so _DSN is not
                ' changed here.
                Dim iniConfig As New GBasic.GConfig()
                iniConfig.Init(GGlobal.GBasicGBGlobal_definst.GB.GPath & "\INI\FENDEVO.ini")
                iniConfig.ReadString("Database", "FENDEVO", "FENDEVO", dsnName, False)
            End If
            Return GBasic.GDsn.GetDSN(dsnName)
        End Function

        ''' <summary>
        ''' Fixed script names, the same for every company.
        ''' </summary>
        Public ReadOnly Property DataTransfertScriptName As String Implements GBasic.IDatabaseConfigurator.DataTransfertScriptName
            Get
                Return "CGDTA.G7"
            End Get
        End Property

        ReadOnly Property JobType As GBasic.GDeclaration.EDBJob Implements GBasic.IDatabaseConfigurator.JobType
            Get
                Return GBasic.GDeclaration.EDBJob.None
            End Get
        End Property


        ReadOnly Property ScriptName As String Implements GBasic.IDatabaseConfigurator.ScriptName
            Get
                Return "CGDTA.JPA"
            End Get
        End Property

        ''' <summary>
        ''' Both name properties ignore their arguments and return the single shared database name.
        ''' </summary>
        ReadOnly Property SQLServerDBName(CompanyCode As String) As String Implements GBasic.IDatabaseConfigurator.SQLServerDBName
            Get
                Return GGDta.SQLServerDBName
            End Get
        End Property

        ReadOnly Property SQLServerFileName(CompanyCode As String, SeasonCode As String) As String Implements GBasic.IDatabaseConfigurator.SQLServerFileName
            Get
                Return GGDta.SQLServerDBName
            End Get
        End Property

        ''' <summary>
        ''' No photo path is supported. The getter returns Nothing, and the setter discards its
        ''' value.
        ''' </summary>
        Public ReadOnly Property HasPhotoPath As Boolean Implements GBasic.IDatabaseConfigurator.HasPhotoPath
            Get
                Return False
            End Get
        End Property

        Public Property PhotoPath As String Implements GBasic.IDatabaseConfigurator.PhotoPath
            Get
                Return Nothing
            End Get
            Set(value As String)

            End Set
        End Property

    End Class
End Class
