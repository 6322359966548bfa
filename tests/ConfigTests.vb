Imports Xunit
Imports GData.GDeclaration

''' <summary>A company's configuration (read, default, 370/HS2 settings), web cash desks, chip types, cash desk control.</summary>
Public Class ConfigTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so Library.Start runs before every
    ''' test body and before any call to GGDta.
    ''' </summary>
    Public Sub New()
        Library.Start()
    End Sub

    ''' <summary>Creates the company's default configuration through the ByRef GetConfig.</summary>
    Private Shared Function CreateDefault(code As String) As GConfig
        ' The ByRef overload stores a default configuration for a company it does not know, as the
        ' unknown-company test shows. The assertion makes the test fail at once if that step
        ' returns False, so every caller gets a configuration that already exists in the store.
        Dim config As GConfig = Nothing
        Assert.True(GGDta.GetConfig(S(code), config))
        Return config
    End Function

    ''' <summary>
    ''' Only company, contractor, desk id and seller vary. Client, user, password and point of sale
    ''' are fixed, and the seller id also shapes the seller name: seller "S3" gives "seller S3",
    ''' which the Find test reads back.
    ''' </summary>
    Private Shared Function WebCashDesk(company As String, contractor As Integer, id As Integer, seller As String) As G370WebCashDesk
        Return New G370WebCashDesk With {.CompanyCode = S(company), .ContractorId = contractor, .CashDeskId = id,
            .ClientID = S("client"), .UserName = S("user"), .Password = S("pw"), .TicketSellerId = S(seller),
            .TicketSellerName = S("seller " & seller), .PointOfSaleName = S("pos")}
    End Function

    ''' <summary>
    ''' Returns the Update result instead of asserting it, so the rollback test can expect False
    ''' from a save with clashing desks. With no desks it still switches the company to a 370
    ''' configuration.
    ''' </summary>
    Private Shared Function Save370(company As String, ParamArray desks As G370WebCashDesk()) As Boolean
        Dim config As New G370Config(company) With {.ACType = GDeclaration.EControlType.EDTACT370}
        config.Url.Value = "http://ac.example/" & company
        For Each desk In desks
            config.WebCashDesks.Add(desk)
        Next
        Return config.Update(True)
    End Function

    <Fact>
    Public Sub GetConfig_AbsentIsNothing_StoredIsReadByType()
        ' Every read below goes through mdb rather than the objects built here, so each assertion
        ' checks what was stored.
        Dim mdb = OwnConnection()
        ' An absent company gives Nothing from both readers, and no default is created on this
        ' path.
        Assert.Null(GGDta.GetConfig(S("C1"), mdb))
        Assert.Null(FENDEVOPersist.Config.Retrieve("C1", mdb))
        CreateDefault("C1")
        Dim config = GGDta.GetConfig(S("C1"), mdb)
        Assert.IsType(Of GConfig)(config)
        Assert.Equal("C1", config.CompanyCode.Value)
        ' A default configuration, with no access control set, comes back from the persistence
        ' layer as ConfigNAC.
        Assert.IsType(Of FENDEVOPersist.ConfigNAC)(FENDEVOPersist.Config.Retrieve("C1", mdb))

        CreateDefault("C2")
        ' Both desks use contractor 7 but desk ids 3 and 4, so their keys differ and both inserts
        ' succeed, unlike the clashing pair in the rollback test.
        Assert.True(Save370("C2", WebCashDesk("C2", 7, 3, "S1"), WebCashDesk("C2", 7, 4, "S2")))
        Dim c370 = Assert.IsType(Of FENDEVOPersist.Config370)(FENDEVOPersist.Config.Retrieve("C2", mdb))
        Assert.Equal("http://ac.example/C2", c370.Url)
        Assert.Equal(GDeclaration.EControlType.EDTACT370, c370.ACType)
        ' The sellers are sorted before comparing because the order in which desks are read is not
        ' asserted.
        Assert.Equal({"S1", "S2"}, c370.WebCashDesks.Select(Function(w) w.TicketSellerId).OrderBy(Function(x) x))
        ' Both desks carry contractor 7, so First gives the same answer whatever the read order.
        Assert.Equal(7, c370.WebCashDesks.First().ContractorId)

        CreateDefault("C3")
        Dim hs2 As New GHS2Config("C3") With {.ACType = GDeclaration.EControlType.EDTCTHSH2, .PortNumber = 8080, .IssuerId = 5, .ReceiverId = 6}
        hs2.HostName.Value = "hs2.example"
        ' Only the time of day, 04:30, is compared after read-back; the date part is not asserted.
        hs2.DayChange.Value = New Date(1900, 1, 1, 4, 30, 0)
        Assert.True(hs2.Update(True))
        ' FromConfig turns the GConfig read back through mdb into the persistence type, and the
        ' test expects the HS2 subtype.
        Dim cHS2 = Assert.IsType(Of FENDEVOPersist.ConfigHS2)(FENDEVOPersist.Config.FromConfig(GGDta.GetConfig(S("C3"), mdb)))
        Assert.Equal("hs2.example", cHS2.HostName)
        Assert.Equal(8080, cHS2.PortNumber)
        Assert.Equal(5, cHS2.IssuerId)
        Assert.Equal(6, cHS2.ReceiverId)
        Assert.Equal(New TimeSpan(4, 30, 0), cHS2.DayChange.TimeOfDay)
    End Sub

    <Fact>
    Public Sub GetAllConfigs_ListsCompanies_LeavesOutFailedRead()
        ' The store is expected to start each test with no configuration rows.
        Assert.Empty(GGDta.GetAllConfigs())
        ' An access control type that the code does not know: read as a plain configuration.
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Config (CompanyCode, ACType, PublishWarning) VALUES ('C0', 3, 0)"))
        CreateDefault("C1")
        CreateDefault("C2")
        ' A save with no desks still turns C2 into a 370 configuration, so GetAllConfigs returns a
        ' G370Config for it.
        Assert.True(Save370("C2"))
        ' A row whose company code reads back as empty (NULL) cannot be found again: left out.
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Config (CompanyCode, ACType, PublishWarning) VALUES ('', 0, 0)"))
        Dim all = GGDta.GetAllConfigs()
        ' Four rows exist, but only C0, C1 and C2 are expected; the row with the empty code is
        ' left out.
        Assert.Equal({"C0", "C1", "C2"}, all.Select(Function(c) c.CompanyCode.Value).OrderBy(Function(x) x))
        Assert.IsType(Of G370Config)(all.Single(Function(c) c.CompanyCode.Value = "C2"))
        Assert.IsType(Of GConfig)(all.Single(Function(c) c.CompanyCode.Value = "C0"))
        ' The overload that takes a connection is expected to give the same three configurations.
        Assert.Equal(3, GGDta.GetAllConfigs(OwnConnection()).Count)
    End Sub

    <Fact>
    Public Sub GetConfigByRef_UnknownCompany_StoresDefaultManufacturersAndLanguage()
        ' The ini files are written after Install and before Init, and the default configuration
        ' created below takes its manufacturers and its language from them.
        Library.Install()
        WriteIni("GDevice.ini", "[Manufacturers]", "1=Maker one", "8=Maker eight", "25=Maker twenty-five", "30=Maker thirty")
        WriteIni("GB.ini", "[GB]", "Language=DE")
        Assert.True(GGDta.Init())
        Dim config As GConfig = Nothing
        Assert.True(GGDta.GetConfig(S("C1"), config))
        Dim stored = GGDta.GetConfig(S("C1"), OwnConnection())
        ' Of the four manufacturers listed, only codes 1 and 25 are expected in the stored
        ' default, each with its label from the ini.
        Assert.Equal({"1", "25"}, stored.SupportedManufacturers.Select(Function(m) m.ManufacturerCode.Value).OrderBy(Function(x) x))
        Assert.Equal("Maker twenty-five", stored.SupportedManufacturers.Single(Function(m) m.ManufacturerCode.Value = "25").ManufacturerLabel.Value)
        ' The Language=DE entry becomes the single supported language.
        Assert.Equal(EListLanguage.DE, stored.SupportedLanguages.Single().LanguageCode)
        Assert.Equal(GDeclaration.EControlType.EDTACTNone, stored.ACType)
        ' Known company: read back, nothing created again.
        Dim again As GConfig = Nothing
        Assert.True(GGDta.GetConfig(S("C1"), again))
        ' The second call reads the existing row, so the count stays at 2 and no defaults are
        ' added twice.
        Assert.Equal(2, again.SupportedManufacturers.Count)
    End Sub

    <Fact>
    Public Sub ConfigUpdate_StoresSettingsAndReplacesLanguagesAndManufacturers()
        ' No Install or Init here, and both listed manufacturers, 1 and 2, end up in the default,
        ' as the next assertion checks.
        WriteIni("GDevice.ini", "[Manufacturers]", "1=One", "2=Two")
        Dim config = CreateDefault("C1")
        Assert.Equal(2, GGDta.GetConfig(S("C1"), OwnConnection()).SupportedManufacturers.Count)
        config.B2CPaymentTypeCode = S("PT")
        config.B2CPaymentMoreInfoCode = S("MI")
        config.OrderPaymentTypeCode = S("OP")
        config.PITCash = S("cash")
        config.AddPay2Attribute = S("attr2")
        config.SaleTimeLimit.Value = New Date(2024, 5, 6, 7, 8, 9)
        config.PublishWarning = 2
        ' Update replaces the stored lists with the ones in memory, so the two default
        ' manufacturers vanish and only "9" is expected afterwards.
        config.SupportedLanguages.Clear()
        config.SupportedLanguages.Add(New GSupportedLanguage(S("C1"), EListLanguage.FR))
        config.SupportedLanguages.Add(New GSupportedLanguage(S("C1"), EListLanguage.IT))
        config.SupportedManufacturers.Clear()
        config.SupportedManufacturers.Add(New GSupportedManufacturer(S("C1"), S("9"), S("Nine")))
        Assert.True(config.Update(True))

        Dim stored = GGDta.GetConfig(S("C1"), OwnConnection())
        Assert.Equal("PT", stored.B2CPaymentTypeCode.Value)
        Assert.Equal("MI", stored.B2CPaymentMoreInfoCode.Value)
        Assert.Equal("OP", stored.OrderPaymentTypeCode.Value)
        Assert.Equal("cash", stored.PITCash.Value)
        Assert.Equal("attr2", stored.AddPay2Attribute.Value)
        ' The sale time limit is kept down to the second.
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), stored.SaleTimeLimit.Value)
        Assert.Equal(2, stored.PublishWarning)
        Assert.Equal({EListLanguage.FR, EListLanguage.IT}, stored.SupportedLanguages.Select(Function(l) l.LanguageCode).OrderBy(Function(x) x))
        Assert.Equal("9", stored.SupportedManufacturers.Single().ManufacturerCode.Value)

        ' A failed language insert (FR twice) changes nothing: not the settings, languages or manufacturers.
        config.PublishWarning = 5
        config.SupportedLanguages.Clear()
        config.SupportedLanguages.Add(New GSupportedLanguage(S("C1"), EListLanguage.FR))
        ' The second FR makes the language insert fail.
        config.SupportedLanguages.Add(New GSupportedLanguage(S("C1"), EListLanguage.FR))
        config.SupportedManufacturers.Clear()
        config.SupportedManufacturers.Add(New GSupportedManufacturer(S("C1"), S("10"), S("Ten")))
        Assert.False(config.Update(True))
        stored = GGDta.GetConfig(S("C1"), OwnConnection())
        ' PublishWarning is still 2 and the lists are unchanged, so the settings write and the
        ' list writes are undone together.
        Assert.Equal(2, stored.PublishWarning)
        Assert.Equal({EListLanguage.FR, EListLanguage.IT}, stored.SupportedLanguages.Select(Function(l) l.LanguageCode).OrderBy(Function(x) x))
        Assert.Equal("9", stored.SupportedManufacturers.Single().ManufacturerCode.Value)
    End Sub

    <Fact>
    Public Sub Config370Update_FailingWebCashDeskRollsBackAll_SwitchToHS2LeavesNo370Rows()
        CreateDefault("C1")
        Assert.True(Save370("C1", WebCashDesk("C1", 7, 3, "S1")))
        ' Two desks with one key: the second insert fails and the whole update is undone.
        Assert.False(Save370("C1", WebCashDesk("C1", 7, 5, "S5"), WebCashDesk("C1", 7, 5, "S6")))
        ' The cast holds because the failed update left C1 as a 370 configuration with its first
        ' desk.
        Dim kept = CType(GGDta.GetConfig(S("C1"), OwnConnection()), G370Config)
        Assert.Equal("S1", kept.WebCashDesks.Cast(Of G370WebCashDesk).Single().TicketSellerId.Value)

        ' Only ACType is set, yet saving it is expected to clear all of the company's 370 data.
        Dim hs2 As New GHS2Config("C1") With {.ACType = GDeclaration.EControlType.EDTCTHSH2}
        Assert.True(hs2.Update(True))
        Dim rs As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        ' UNION ALL counts rows across both 370 tables in one query. A count of 0 means the switch
        ' removed both the configuration row and its desk rows.
        Assert.True(GGDta.ExecuteQueryWithResult("SELECT CompanyCode FROM [370Config] UNION ALL SELECT CompanyCode FROM [370WebCashDesk]", rs, nbr))
        Assert.Equal(0, nbr)
        Dim read = Assert.IsType(Of GHS2Config)(GGDta.GetConfig(S("C1"), OwnConnection()))
        ' IssuerId is never set on this object, yet it reads back as 1.
        Assert.Equal(1, read.IssuerId)
    End Sub

    <Fact>
    Public Sub WebCashDeskFind_FourOverloads_FoundAndNotFound()
        CreateDefault("C1")
        ' Seller S1 is stored with desk id -1 and seller S3 with desk id 3, both under contractor
        ' 7.
        Assert.True(Save370("C1", WebCashDesk("C1", 7, -1, "S1"), WebCashDesk("C1", 7, 3, "S3")))
        Dim desk As New G370WebCashDesk
#Disable Warning BC40000
        ' Company plus contractor finds the desk with id -1, so seller S1 is expected, not S3.
        Assert.True(desk.Find(S("C1"), 7))
        Assert.Equal("S1", desk.TicketSellerId.Value)
        Assert.False(New G370WebCashDesk().Find(S("C1"), 8))
        Assert.True(desk.Find(S("C1"), 7, 3))
        Assert.Equal("S3", desk.TicketSellerId.Value)
        Assert.Equal(3, desk.CashDeskId)
        Assert.False(New G370WebCashDesk().Find(S("C1"), 7, 4))
#Enable Warning BC40000
        ' A fresh object, so fields filled by the earlier Find calls cannot satisfy the assertions
        ' below.
        desk = New G370WebCashDesk
        Assert.True(desk.Find(S("C1"), 7, S("S1")))
        Assert.Equal("client", desk.ClientID.Value)
        ' Seller S3 exists under contractor 7, but this overload does not find it; only S1, stored
        ' with desk id -1, is found by seller alone.
        Assert.False(New G370WebCashDesk().Find(S("C1"), 7, S("S3")))
        Assert.True(desk.Find(S("C1"), 7, 3, S("S3")))
        Assert.Equal("seller S3", desk.TicketSellerName.Value)
        ' Company C2 has no desks, so all four keys must match.
        Assert.False(New G370WebCashDesk().Find(S("C2"), 7, 3, S("S3")))
    End Sub

    <Fact>
    Public Sub SupportedChipTypes_AddListDelete()
        Dim chips As New GMSupportedChipType
        ' Chip types are keyed by company and code: (C1, 4) fails the second time, while (C2, 4)
        ' is accepted.
        Assert.True(chips.AddNew(New GSupportedChipType(S("C1"), 4, S("Mifare")), True))
        Assert.True(chips.AddNew(New GSupportedChipType(S("C1"), 6, S("Legic")), True))
        Assert.True(chips.AddNew(New GSupportedChipType(S("C2"), 4, S("Mifare")), True))
        Assert.False(chips.AddNew(New GSupportedChipType(S("C1"), 4, S("again")), True))
        Dim mdb = OwnConnection()
        Dim list = chips.GetChipTypes(mdb, S("C1"))
        Assert.Equal({4, 6}, list.Select(Function(c) c.ChipTypeCode).OrderBy(Function(x) x))
        Assert.Equal("Legic", list.Single(Function(c) c.ChipTypeCode = 6).ChipTypeLabel.Value)
        ' Deleting for C1 leaves C2's single chip type in place.
        Assert.True(chips.DeleteAllFromCompany(S("C1"), True))
        Assert.Empty(chips.GetChipTypes(mdb, S("C1")))
        Assert.Single(chips.GetChipTypes(mdb, S("C2")))
    End Sub

    ''' <summary>
    ''' Every partner belongs to company C1, while the desk company and desk code point to a cash
    ''' desk, here in company K.
    ''' </summary>
    Private Shared Sub AddPartner(code As String, deskCompany As String, desk As String, Optional type As GDeclaration.EPartnerType = GDeclaration.EPartnerType.EInternet)
        Dim partner As New GPartner With {.Type = type}
        partner.CompanyCode = S("C1")
        partner.Code = S(code)
        partner.CashDeskCompanyCode = S(deskCompany)
        partner.CashDeskCode = S(desk)
        Assert.True(partner.AddNew(True))
    End Sub

    <Fact>
    Public Sub ControlCashDesk_PassesOnlyAnInventoriedDeskKnownToAccessControlAndFree()
        ' Desks 10 and 11 sell and 12 to 14 do not. Desk 99 has no section.
        WriteIni("GData.ini", "[CashDesk K/10]", "Sale=1", "[CashDesk K/11]", "Sale=1", "[CashDesk K/12]", "Sale=0", "[CashDesk K/13]", "Sale=0", "[CashDesk K/14]", "Sale=0")
        CreateDefault("K")
        ' Web cash desks exist for 10, 12 and 13 only, with seller ids equal to the desk numbers.
        Assert.True(Save370("K", WebCashDesk("K", 7, 10, "10"), WebCashDesk("K", 7, 12, "12"), WebCashDesk("K", 7, 13, "13")))
        ' The local partner has empty desk codes.
        AddPartner("LOCAL", "", "", GDeclaration.EPartnerType.ELocal)
        AddPartner("P10", "K", "10")
        AddPartner("P11", "K", "11")
        AddPartner("P12", "K", "12")
        AddPartner("P13", "K", "13")
        ' P13 and P13B point to the same desk 13.
        AddPartner("P13B", "K", "13")
        AddPartner("P99", "K", "99")
        AddPartner("P14", "K", "14")
        Assert.False(GGDta.ControlCashDesk(S("C1"), S("NOBODY")))
        ' The local partner passes, even though it names no desk.
        Assert.True(GGDta.ControlCashDesk(S("C1"), S("LOCAL")))
        Assert.False(GGDta.ControlCashDesk(S("C1"), S("P99")))   ' not in the inventory
        Assert.True(GGDta.ControlCashDesk(S("C1"), S("P10")))    ' selling desk with its web cash desk
        Assert.False(GGDta.ControlCashDesk(S("C1"), S("P11")))   ' selling desk without web cash desk
        Assert.True(GGDta.ControlCashDesk(S("C1"), S("P12")))    ' desk that does not sell
        Assert.False(GGDta.ControlCashDesk(S("C1"), S("P13")))   ' desk shared by two partners
        Assert.False(GGDta.ControlCashDesk(S("C1"), S("P14")))   ' desk unknown to access control
    End Sub
End Class
