Imports Xunit

''' <summary>Partners, their B2B links, contracts, sales check, cascade deletes and the sweep.</summary>
Public Class PartnerTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so Library.Start() runs before
    ''' every test. Assertions such as three partners in GetPartners_AllByCompanyAndOnOwnConnection
    ''' assume that no rows from other tests remain at this point.
    ''' </summary>
    Public Sub New()
        Library.Start()
    End Sub

    <Fact>
    Public Sub Partner_AddFindUpdateAnonymousContactDelete()
        AddPartner("C1", "P1")
        ' The second partner in the same company checks that Update and UpdateAnonymousContact
        ' change only the row whose key matches, not every partner of C1.
        Dim neighbour = AddPartner("C1", "P2")
        Dim found As New GPartner
        Assert.True(found.Find(S("C1"), S("P1")))
        Assert.Equal("Shop P1", found.Label.Value)
        Assert.Equal(EPartnerType.ELocal, found.Type)
        found.Label = S("Renamed")
        found.Type = EPartnerType.EInternet
        Assert.True(found.Update(True))
        ' Reading back on the connection from OwnConnection uses the Find overload that takes a
        ' connection, so both overloads are covered.
        Dim own = OwnConnection()
        Dim again As New GPartner
        Assert.True(again.Find(S("C1"), S("P1"), own))
        Assert.Equal("Renamed", again.Label.Value)
        Assert.Equal(EPartnerType.EInternet, again.Type)
        ' U1 and D1 are set by AddPartner. Update must keep the user and cash desk fields that
        ' were not touched in this test.
        Assert.Equal("C1 U1 C1 D1", String.Join(" ", again.UserCompanyCode.Value, again.UserCode.Value, again.CashDeskCompanyCode.Value, again.CashDeskCode.Value))
        Assert.True(neighbour.Find(S("C1"), S("P2")))
        Assert.Equal("Shop P2", neighbour.Label.Value)
        again.Anonymous_CompanyCode = S("C1")
        again.Anonymous_ContactID = S("A7")
        ' The anonymous contact is written through the instance loaded on the own connection. A
        ' fresh Find on another instance confirms it was stored, while P2 keeps an empty contact
        ' ID.
        Assert.True(again.UpdateAnonymousContact(own, True))
        Assert.True(found.Find(S("C1"), S("P1")))
        Assert.Equal("A7", found.Anonymous_ContactID.Value)
        Assert.True(neighbour.Find(S("C1"), S("P2")))
        Assert.Equal("", neighbour.Anonymous_ContactID.Value)
        Assert.True(found.Delete(True))
        Assert.False(New GPartner().Find(S("C1"), S("P1")))
        ' A failed Find leaves the searched company and code, joined by one space, in
        ' LastError.Info.
        Assert.Equal("C1 P1", LastError.Info)
    End Sub

    <Fact>
    Public Sub GetPartners_AllByCompanyAndOnOwnConnection()
        AddPartner("C1", "P1")
        AddPartner("C1", "P2")
        AddPartner("C2", "P1")
        Assert.Equal(3, GGDta.GetPartners().Count)
        ' GetPartners gives no order that the test relies on, so codes are sorted before they are
        ' compared.
        Assert.Equal({"P1", "P2"}, GGDta.GetPartners(S("C1")).Select(Function(p) p.Code.Value).OrderBy(Function(c) c))
        Dim own = OwnConnection()
        Assert.Equal("C2", GGDta.GetPartners(S("C2"), own).Single().CompanyCode.Value)
        ' An unknown company yields an empty collection. Assert.Empty would throw on Nothing.
        Assert.Empty(GGDta.GetPartners(S("C9")))
    End Sub

    <Fact>
    Public Sub DataProxy_CachesPartnersContractsAndMissesUntilReset()
        ' Lookups before any row exists return Nothing, and the proxy keeps that miss. Even after
        ' the rows are added, both lookups stay Nothing until Reset.
        Assert.Null(GDataProxy.GetPartner(S("C1"), S("P1")))
        Assert.Null(GDataProxy.GetContract(S("C1"), S("K1")))
        AddPartnerContract("P1", "K1", "ID1")
        ' GCodeAndCompany takes the code first and the company second, which is the reverse of the
        ' two-argument GetPartner(company, code) overload.
        Assert.Null(GDataProxy.GetPartner(New GBasic.GCodeAndCompany("P1", "C1")))
        Assert.Null(GDataProxy.GetContract(New GBasic.GCodeAndCompany("K1", "C1")))
        GDataProxy.Reset()
        Dim partner = GDataProxy.GetPartner(New GBasic.GCodeAndCompany("P1", "C1"))
        Assert.Equal("Shop P1", partner.Label.Value)
        ' Assert.Same shows that both key forms return the one cached instance, not two loaded
        ' copies.
        Assert.Same(partner, GDataProxy.GetPartner(S("C1"), S("P1")))
        Assert.Equal("Contract K1", GDataProxy.GetContract(New GBasic.GCodeAndCompany("K1", "C1")).Label.Value)
        Dim cached = GDataProxy.GetPartnerContract(New GBasic.GCodeAndCompany("P1", "C1"), New GBasic.GCodeAndCompany("K1", "C1"))
        Assert.Equal("ID1", cached.ClientID.Value)
        ' Partner P1 exists, but no partner contract with K2 does, so the lookup is Nothing.
        Assert.Null(GDataProxy.GetPartnerContract(New GBasic.GCodeAndCompany("P1", "C1"), New GBasic.GCodeAndCompany("K2", "C1")))
    End Sub

    <Fact>
    Public Sub MakeItemList_OnCallerQuery()
        AddPartner("C2", "B1")
        AddPartner("C1", "A1")
        ' The query has no ORDER BY, and the expected order A1, B1 is the reverse of insertion
        ' order. With both flags True, the label is "code-company", two spaces, then the label,
        ' and Suffix holds the company.
        Dim items = GPartner.MakeItemList(True, True, "SELECT Code, CompanyCode, Label FROM Partner", "Code", "CompanyCode", "Label").ToList()
        Assert.Equal({"A1", "B1"}, items.Select(Function(i) i.Code))
        Assert.Equal("A1-C1  Shop A1", items(0).Label)
        Assert.Equal("C1", items(0).Suffix)
        ' With both flags False, the company is left out of the label: "B1  Shop B1".
        Dim plain = GPartner.MakeItemList(False, False, "SELECT Code, CompanyCode, Label FROM Partner WHERE Code='B1'", "Code", "CompanyCode", "Label").Single()
        Assert.Equal("B1  Shop B1", plain.Label)
        ' A query on a table that does not exist gives an empty list rather than an exception.
        Assert.Empty(GPartner.MakeItemList(False, False, "SELECT nothing FROM Nowhere", "Code", "CompanyCode", "Label"))
    End Sub

    <Fact>
    Public Sub B2BLinks_AddFindListDelete()
        Dim p = AddPartner("C1", "P1")
        Assert.Empty(p.GetB2Bs())
        ' The last constructor value (S1) is the third key used by Find. The second (CU1) comes
        ' back as ContractCustomer_Code.
        Assert.True(New GPartnerB2B(p, S("C1"), S("CU1"), S("S1")).AddNew(True))
        Dim second As New GPartnerB2B(p, S("C1"), S("CU2"), S("S2"))
        Assert.True(second.AddNew(True))
        Dim found As New GPartnerB2B
        Assert.True(found.Find(S("C1"), S("P1"), S("S1")))
        Assert.Equal("CU1", found.ContractCustomer_Code.Value)
        Dim own = OwnConnection()
        Assert.True(New GPartnerB2B().Find(S("C1"), S("P1"), S("S2"), own))
        Assert.False(New GPartnerB2B().Find(S("C1"), S("P1"), S("S9")))
        Assert.Equal(2, p.GetB2Bs().Count)
        ' Deleting one link leaves the other. DeleteB2Bs then removes the rest for the partner.
        Assert.True(second.Delete(True))
        Assert.Equal("CU1", p.GetB2Bs().Single().ContractCustomer_Code.Value)
        Assert.True(p.DeleteB2Bs(True))
        Assert.Empty(p.GetB2Bs())
    End Sub

    <Fact>
    Public Sub Contract_AddFindUpdateListDelete()
        Dim k = AddContract("C1", "K1")
        AddContract("C2", "K2")
        ' K3 shares company C1 with K1, so it shows that Update touches only K1. K2 in C2 checks
        ' company filtering in GetContracts.
        Dim neighbour = AddContract("C1", "K3")
        Dim found As New GContract
        Assert.True(found.Find(S("C1"), S("K1")))
        Assert.Equal("Contract K1", found.Label.Value)
        found.Label = S("Changed")
        found.CashDeskModelCode = S("M2")
        Assert.True(found.Update(True))
        ' The original instance k reloads the values that were saved through another instance.
        Assert.True(k.Find(S("C1"), S("K1")))
        Assert.Equal("Changed", k.Label.Value)
        Assert.Equal("M2", k.CashDeskModelCode.Value)
        Assert.True(neighbour.Find(S("C1"), S("K3")))
        Assert.Equal("Contract K3", neighbour.Label.Value)
        Assert.Equal(3, GGDta.GetContracts().Count)
        Assert.Equal("K2", GGDta.GetContracts(S("C2")).Single().Code.Value)
        Assert.Empty(GGDta.GetContracts(S("C9")))
        Assert.Empty(k.GetPartnerContracts())
        ' AddPartnerContract finds the existing K1 instead of adding it again, so the new link
        ' belongs to k.
        AddPartnerContract("P1", "K1", "ID1")
        Assert.Equal("P1", k.GetPartnerContracts().Single().Partner_Code.Value)
        Assert.True(k.Delete(True))
        Assert.False(New GContract().Find(S("C1"), S("K1")))
        ' As with partners, the failed Find leaves "C1 K1" in LastError.Info.
        Assert.Equal("C1 K1", LastError.Info)
    End Sub

    <Fact>
    Public Sub PartnerContract_AddFindUpdateListDelete()
        Dim pc = AddPartnerContract("P1", "K1", "ID1")
        AddPartnerContract("P1", "K2", "ID2")
        Dim found As New GPartnerContract
        Assert.True(found.Find(S("C1"), S("P1"), S("C1"), S("K1")))
        Assert.Equal("ID1", found.ClientID.Value)
        Assert.True(found.DepotAllowed.Value)
        ' A new partner contract has a null LastPublishDate, and DepotAllowed is True, as asserted
        ' above.
        Assert.True(found.LastPublishDate.DateIsNull())
        found.LastPublishDate = New GBasic.GBDate(New Date(2024, 5, 6, 7, 8, 9))
        found.LastPublishState = ELastPublishState.EOK
        found.PublishType = EPublishType.EOPOS
        found.DepotAllowed = New GBasic.GBBoolean(False)
        found.FavouriteDomain = 3
        found.Password = S("new")
        Assert.True(found.Update(True))
        Dim byCredentials As New GPartnerContract
        ' After Update set Password to "new", the old password "pw" no longer matches. This shows
        ' that Update stores the password.
        Assert.False(byCredentials.Find(S("ID1"), S("login"), S("pw")))
        Dim own = OwnConnection()
        Assert.True(byCredentials.Find(S("ID1"), S("login"), S("new"), own))
        ' The contract found by client ID, login and password is equal to the one the helper
        ' created.
        Assert.Equal(pc, byCredentials)
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), byCredentials.LastPublishDate.Value)
        Assert.Equal(ELastPublishState.EOK, byCredentials.LastPublishState)
        Assert.Equal(EPublishType.EOPOS, byCredentials.PublishType)
        Assert.False(byCredentials.DepotAllowed.Value)
        Assert.Equal(3, byCredentials.FavouriteDomain)
        Dim partner As New GPartner
        Assert.True(partner.Find(S("C1"), S("P1")))
        Assert.Equal({"K1", "K2"}, partner.GetContracts().Select(Function(c) c.Contract_Code.Value).OrderBy(Function(c) c))
        ' Both of P1's contracts belong to company C1, and both overloads return them. Company C9
        ' returns none.
        Assert.Equal(2, GGDta.GetPartnerContracts(S("C1")).Count)
        Assert.Equal(2, GGDta.GetPartnerContracts(S("C1"), own).Count)
        Assert.Empty(GGDta.GetPartnerContracts(S("C9")))
        Assert.True(pc.Delete(True))
        Assert.False(New GPartnerContract().Find(S("C1"), S("P1"), S("C1"), S("K1")))
        ' After pc is deleted, only K2 remains. DeleteContracts then removes it as well.
        Assert.Equal("K2", partner.GetContracts().Single().Contract_Code.Value)
        Assert.True(partner.DeleteContracts(True))
        Assert.Empty(partner.GetContracts())
    End Sub

    <Fact>
    Public Sub PartnerContract_AddNewRefusesSameCredentialsOrClientIdInCompany()
        AddPartnerContract("P1", "K1", "ID1")
        Dim partner2 = AddPartner("C1", "P2")
        Dim contract = New GContract With {.CompanyCode = S("C1"), .Code = S("K1")}
        Dim sameCredentials As New GPartnerContract(partner2, contract, S("ID1"), S("login"), S("pw"))
        ' Partner P2 reuses client ID ID1 together with login and pw, so the credentials message
        ' is raised.
        Assert.False(sameCredentials.AddNew(True))
        Assert.Equal("A catalogue already exists with these credentials", LastError.message.Message)
        Dim sameClientId As New GPartnerContract(partner2, contract, S("ID1"), S("other"), S("pw"))
        ' With the same client ID but a different login, the refusal changes to the ClientId
        ' message.
        Assert.False(sameClientId.AddNew(True))
        Assert.Equal("A catalogue already exists with this ClientId", LastError.message.Message)
        ' A refused AddNew writes no row for P2.
        Assert.False(New GPartnerContract().Find(S("C1"), S("P2"), S("C1"), S("K1")))
        Dim otherCompany As New GPartnerContract(AddPartner("C2", "P1"), contract, S("ID1"), S("other"), S("pw"))
        ' A partner of company C2 may reuse ID1, so both uniqueness checks are scoped to the
        ' partner's company.
        Assert.True(otherCompany.AddNew(True))
        ' Login and pw may repeat when the client ID differs (ID2), so the credentials check
        ' includes the client ID.
        Assert.True(New GPartnerContract(partner2, contract, S("ID2"), S("login"), S("pw")).AddNew(True))
    End Sub

    <Fact>
    Public Sub CatalogDefinition_FoundOnlyWithTicketCatalogue()
        StartOnSqlServer()
        Dim pc = AddPartnerContract("P1", "K1", "ID1")
        ' A partner contract alone is not enough. CatalogDefinition.Find returns Nothing until a
        ' ticket catalogue exists.
        Assert.Null(FENDEVOPersist.CatalogDefinition.Find("ID1", "login", "pw"))
        ' This is taken one second early so the InRange check accepts a stored insert date
        ' slightly before the current time.
        Dim before = Date.Now.AddSeconds(-1)
        Assert.True(New GTicketCatalogue(pc, "<catalogue/>").AddNew(True))
        Dim definition = FENDEVOPersist.CatalogDefinition.Find("ID1", "login", "pw")
        Assert.Equal("C1 P1 C1 K1", String.Join(" ", definition.PartnerCompanyCode, definition.PartnerCode, definition.ContractCompanyCode, definition.ContractCode))
        ' The helper never sets PublishType, so EDTA is what a newly added partner contract
        ' carries into the definition.
        Assert.Equal(EPublishType.EDTA, definition.PublishType)
        Assert.InRange(definition.CatalogInsertDate, before, Date.Now)
        Dim own = OwnConnection()
        Assert.NotNull(FENDEVOPersist.CatalogDefinition.Find("ID1", "login", "pw", own))
        ' A wrong password returns Nothing.
        Assert.Null(FENDEVOPersist.CatalogDefinition.Find("ID1", "login", "wrong"))
    End Sub

    <Fact>
    Public Sub Lock_AddLockUnlockFind()
        ' NewLock only builds the object; nothing is saved until AddNew.
        Dim lock = NewLock("P1", "K1")
        Dim own = OwnConnection()
        ' With no lock row yet, IsPublicationRunning is False.
        Assert.False(lock.IsPublicationRunning(S("C1"), S("P1"), S("C1"), S("K1"), own))
        Assert.True(lock.AddNew(True))
        Assert.True(NewLock("P1", "K2").AddNew(True))
        Assert.True(lock.Lock(True))
        Dim read As New GpartnerContractLock
        ' A separate instance sees the flag that Lock set. UnLock clears it again.
        Assert.True(read.IsPublicationRunning(S("C1"), S("P1"), S("C1"), S("K1"), own))
        Assert.True(lock.UnLock(True))
        Assert.False(read.IsPublicationRunning(S("C1"), S("P1"), S("C1"), S("K1"), own))
        lock.PublicationRunning = New GBasic.GBBoolean(True)
        ' Setting PublicationRunning and calling Update has the same stored effect as Lock.
        Assert.True(lock.Update(True))
        Assert.True(read.Find(S("C1"), S("P1"), S("C1"), S("K1")))
        Assert.True(read.PublicationRunning.Value)
        ' The K2 lock row was added but never locked, so it stays False.
        Assert.False(read.IsPublicationRunning(S("C1"), S("P1"), S("C1"), S("K2"), own))
        Assert.False(read.Find(S("C1"), S("P1"), S("C1"), S("K9"), own))
    End Sub

    <Fact>
    Public Sub ExistSales_FalseWithoutOrderTrueWithOne()
        Dim partner = AddPartner("C1", "P1")
        Dim contract = AddContract("C1", "K1")
        Assert.False(partner.ExistSales())
        Assert.False(contract.ExistSales())
        ' Order is a reserved word in SQL, hence the brackets. One order row referencing both P1
        ' and K1 makes both ExistSales calls True.
        Exec("INSERT INTO [Order] (InternalRef, OrderID, Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code) VALUES ('R1', 'O1', 'C1', 'P1', 'C1', 'K1')")
        Assert.True(partner.ExistSales())
        Assert.True(contract.ExistSales())
    End Sub

    <Fact>
    Public Sub Partner_DeleteCascadeTakesItsDependentData()
        StartOnSqlServer()
        Dim pc = AddPartnerContract("P1", "K1", "ID1")
        ' The P2 rows that share contract K1 show how far the partner cascade reaches: they must
        ' all survive.
        AddPartnerContract("P2", "K1", "ID2")
        Dim partner As New GPartner
        Assert.True(partner.Find(S("C1"), S("P1")))
        Exec("INSERT INTO ConfigOCC (Partner_CompanyCode, Partner_Code, Url) VALUES ('C1', 'P1', 'u'), ('C1', 'P2', 'u')")
        Assert.True(New GPartnerB2B(partner, S("C1"), S("CU1"), S("S1")).AddNew(True))
        Publish("T1", "P1", "K1")
        Publish("T2", "P2", "K1")
        Assert.True(New GTicketCatalogue(pc, "<c/>").AddNew(True))
        Assert.True(partner.DeleteCascade(True))
        ' The partner's B2B link and its ticket catalogue are both removed.
        Assert.Equal(0, Count("PartnerB2B") + Count("TicketCatalogue"))
        ' Each remaining check uses OnlyValue, which also asserts exactly one row. Only P2's
        ' config, ticket, property, partner contract and partner are left.
        Assert.Equal("P2", OnlyValue("Partner_Code", "ConfigOCC"))
        Assert.Equal("T2", OnlyValue("InternalRef", "PublishedTicket"))
        Assert.Equal("T2", OnlyValue("PublishedTicket_InternalRef", "PublishedProperty"))
        Assert.Equal("P2", OnlyValue("Partner_Code", "PartnerContract"))
        Assert.Equal("P2", OnlyValue("Code", "Partner"))
    End Sub

    <Fact>
    Public Sub Contract_And_PartnerContract_DeleteCascade()
        StartOnSqlServer()
        Dim pc11 = AddPartnerContract("P1", "K1", "ID1")
        Dim pc21 = AddPartnerContract("P2", "K1", "ID2")
        Dim pc12 = AddPartnerContract("P1", "K2", "ID3")
        For Each pc In {pc11, pc21, pc12}
            ' The internal refs are TP1K1, TP2K1 and TP1K2, one per partner contract.
            PublishWithCatalogueAndLock(pc, "T" & pc.Partner_Code.Value & pc.Contract_Code.Value)
        Next
        ' This Contractor row shares no key with pc12, yet the check below expects Contractor to
        ' be empty after pc12's cascade.
        Exec("INSERT INTO Contractor (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, Contractor) VALUES ('C1', 'GESKI', 'C1', 'GESKI', '<x/>')")
        Assert.True(pc12.DeleteCascade(True))
        Assert.Equal(0, Count("Contractor"))
        ' Of three partner contracts, catalogues and tickets, only pc12's are gone.
        Assert.Equal(2, Count("PartnerContract"))
        Assert.Equal(2, Count("TicketCatalogue"))
        Assert.Equal(2, Count("PublishedTicket"))
        Dim contract As New GContract
        Assert.True(contract.Find(S("C1"), S("K1")))
        Assert.True(contract.DeleteCascade(True))
        Assert.Equal("K2", OnlyValue("Code", "Contract"))
        Assert.Equal(0, Count("PartnerContract") + Count("TicketCatalogue") + Count("PublishedTicket") + Count("PublishedProperty"))
        ' The one lock left is pc12's (P1/K2). So pc12.DeleteCascade kept its lock row, while the
        ' contract cascade removed both K1 locks.
        Assert.Equal("K2", OnlyValue("Contract_Code", "PartnerContractLock"))
    End Sub

    <Fact>
    Public Sub DeleteAllPublishedTickets_ByPartnerContractContractAndPartner()
        Dim pc11 = AddPartnerContract("P1", "K1", "ID1")
        AddPartnerContract("P2", "K1", "ID2")
        AddPartnerContract("P1", "K2", "ID3")
        AddPartnerContract("P2", "K2", "ID4")
        For Each key In {"P1K1", "P2K1", "P1K2", "P2K2"}
            ' For "P2K1", Substring(0, 2) gives partner P2 and Substring(2) gives contract K1. The
            ' ticket ref is "TP2K1".
            Publish("T" & key, key.Substring(0, 2), key.Substring(2))
        Next
        Assert.True(pc11.DeleteAllPublishedTickets(True))
        ' Only TP1K1 and its property go, leaving three of each.
        Assert.Equal(3, Count("PublishedTicket"))
        Assert.Equal(3, Count("PublishedProperty"))
        Dim contract As New GContract
        Assert.True(contract.Find(S("C1"), S("K1")))
        Assert.True(contract.DeleteAllPublishedTickets(True))
        ' The contract K1 also covers TP2K1, so two properties remain.
        Assert.Equal(2, Count("PublishedProperty"))
        Dim partner As New GPartner
        Assert.True(partner.Find(S("C1"), S("P2")))
        Assert.True(partner.DeleteAllPublishedTickets(True))
        ' P2's last ticket, TP2K2, is removed, so TP1K2 is the only ticket and property left.
        Assert.Equal("TP1K2", OnlyValue("InternalRef", "PublishedTicket"))
        Assert.Equal("TP1K2", OnlyValue("PublishedTicket_InternalRef", "PublishedProperty"))
    End Sub

    <Fact>
    Public Sub CollectUnlinkedData_RemovesWhatHasNoPartnerContract()
        StartOnSqlServer()
        Dim kept = AddPartnerContract("P1", "K1", "ID1")
        Dim gone = AddPartnerContract("P2", "K1", "ID2")
        For Each pc In {kept, gone}
            PublishWithCatalogueAndLock(pc, "T" & pc.Partner_Code.Value)
        Next
        ' A plain Delete removes only the partner contract. P2's lock, ticket, property and
        ' catalogue stay until the sweep.
        Assert.True(gone.Delete(True))
        ' The sweep runs on a new, empty GPartner, so it does not depend on any loaded key.
        Assert.True(New GPartner().CollectUnlinkedData(True))
        Assert.Equal("P1", OnlyValue("Partner_Code", "PartnerContractLock"))
        Assert.Equal("TP1", OnlyValue("InternalRef", "PublishedTicket"))
        Assert.Equal("TP1", OnlyValue("PublishedTicket_InternalRef", "PublishedProperty"))
        Assert.Equal("P1", OnlyValue("Partner_Code", "TicketCatalogue"))
        ' A second sweep still succeeds and removes nothing more.
        Assert.True(New GPartner().CollectUnlinkedData(True))
        Assert.Equal(1, Count("PublishedTicket"))
    End Sub

    ' --- helpers ---

    Private Shared Function AddPartner(company As String, code As String) As GPartner
        ' The fixed values U1, D1, ELocal and "Shop " plus the code are what the partner tests
        ' assert.
        Dim p As New GPartner With {.CompanyCode = S(company), .Code = S(code), .Label = S("Shop " & code),
            .UserCompanyCode = S(company), .UserCode = S("U1"), .CashDeskCompanyCode = S(company), .CashDeskCode = S("D1"), .Type = EPartnerType.ELocal}
        Assert.True(p.AddNew(True))
        Return p
    End Function

    Private Shared Function AddContract(company As String, code As String) As GContract
        ' Tests expect the label "Contract " plus the code, and CashDeskModelCode M1 until it is
        ' changed.
        Dim k As New GContract With {.CompanyCode = S(company), .Code = S(code), .Label = S("Contract " & code), .CashDeskModelCompanyCode = S(company), .CashDeskModelCode = S("M1")}
        Assert.True(k.AddNew(True))
        Return k
    End Function

    ''' <summary>A partner contract of company C1 (partner and contract made when missing), login "login", password "pw".</summary>
    Private Shared Function AddPartnerContract(partner As String, contract As String, clientId As String) As GPartnerContract
        Dim p As New GPartner
        ' Looking the partner up first lets several partner contracts share one partner row. The
        ' same holds for the contract below.
        If Not p.Find(S("C1"), S(partner)) Then p = AddPartner("C1", partner)
        Dim k As New GContract
        If Not k.Find(S("C1"), S(contract)) Then k = AddContract("C1", contract)
        ' Every partner contract made here uses login "login" and password "pw", which the
        ' credential and catalogue tests rely on.
        Dim pc As New GPartnerContract(p, k, S(clientId), S("login"), S("pw"))
        Assert.True(pc.AddNew(True))
        Return pc
    End Function

    Private Shared Function NewLock(partner As String, contract As String) As GpartnerContractLock
        Return New GpartnerContractLock With {.Partner_CompanyCode = S("C1"), .Partner_Code = S(partner), .Contract_CompanyCode = S("C1"), .Contract_Code = S(contract)}
    End Function

    ''' <summary>A published ticket of company C1 with one property, as the publisher leaves them.</summary>
    Private Shared Sub Publish(internalRef As String, partner As String, contract As String)
        ' Each ticket belongs to company C1. Its property is linked through
        ' PublishedTicket_CompanyCode and PublishedTicket_InternalRef, which the cascade checks
        ' read back.
        Exec(String.Format("INSERT INTO PublishedTicket (InternalRef, CompanyCode, Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code) VALUES ('{0}', 'C1', 'C1', '{1}', 'C1', '{2}')", internalRef, partner, contract))
        Exec(String.Format("INSERT INTO PublishedProperty (PublishedTicket_CompanyCode, PublishedTicket_InternalRef, PKey, PValue) VALUES ('C1', '{0}', 'k', 'v')", internalRef))
    End Sub

    ''' <summary>Gives a partner contract a published ticket, a ticket catalogue and a lock row.</summary>
    Private Shared Sub PublishWithCatalogueAndLock(pc As GPartnerContract, internalRef As String)
        Publish(internalRef, pc.Partner_Code.Value, pc.Contract_Code.Value)
        ' The catalogue and lock are added after the ticket. Each call is asserted, so a refused
        ' insert fails the test at this point.
        Assert.True(New GTicketCatalogue(pc, "<c/>").AddNew(True))
        Assert.True(NewLock(pc.Partner_Code.Value, pc.Contract_Code.Value).AddNew(True))
    End Sub

    Private Shared Sub Exec(sql As String)
        ' A failed statement fails the test right at the insert rather than at a later count.
        Assert.True(GGDta.ExecuteQuery(sql))
    End Sub

    Private Shared Function Count(table As String) As Integer
        Dim rs As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        ' Only the row count returned in nbr is used; selecting 1 avoids depending on column
        ' names.
        Assert.True(GGDta.ExecuteQueryWithResult("SELECT 1 FROM " & table, rs, nbr))
        Return nbr
    End Function

    ''' <summary>The value of the table's only row.</summary>
    Private Shared Function OnlyValue(column As String, table As String) As String
        Dim rs As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Assert.True(GGDta.ExecuteQueryWithResult("SELECT " & column & " FROM " & table, rs, nbr))
        ' Exactly one row is required. A missing row or an extra row fails here before the column
        ' is read.
        Assert.Equal(1, nbr)
        Return CStr(rs.rdoColumns(column).Value)
    End Function
End Class
