Imports Xunit
Imports FendeVo.FENDEVOPersist

''' <summary>
''' Ticket catalogue and contractor data of a partner contract (SQL Server only), published tickets
''' and their properties, and their reads.
''' </summary>
Public Class CatalogueTests
    Private Const NotFound As String = "The published ticket was not found"

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so Library.Install runs again
    ''' before every test and no test starts from another test's rows.
    ''' </summary>
    Public Sub New()
        Library.Install()
    End Sub

    <Fact>
    Public Sub TicketCatalogue_StoredReadAndDeleted()
        ' The catalogue and contractor are SQL Server only, so this test switches to the SQL
        ' Server DSN first. Writes such as AddNew(True) take no connection argument, while the
        ' reads below go through mdb, this test's own connection.
        Dim mdb = StartOnSqlServer()
        Dim pc = NewPartnerContract("P1", "K1")
        Assert.True(New GTicketCatalogue(pc, "<catalogue/>").AddNew(True))
        Dim cat As New GTicketCatalogue
        Assert.True(pc.GetTicketCatalogue(mdb, cat))
        Assert.Equal("<catalogue/>", cat.Catalogue.Value)
        Assert.Equal("K1", cat.Contract_Code.Value)
        ' The insert date is stamped in local time when the catalogue is stored, so it must fall
        ' within the minute before this check.
        Assert.InRange(cat.InsertDate.Value, Now.AddMinutes(-1), Now)
        ' These are the four keys NewPartnerContract gave: partner C1/P1 and contract C2/K1. The
        ' row found must carry all four back, together with the stored XML.
        Dim data = CatalogData.Find("C1", "P1", "C2", "K1", mdb)
        Assert.Equal({"C1", "P1", "C2", "K1", "<catalogue/>"}, {data.PartnerCompanyCode, data.PartnerCode, data.ContractCompanyCode, data.ContractCode, data.Xml})
        Assert.True(cat.Delete(True))
        ' After Delete the same keys find nothing. The miss leaves the four keys in the error's
        ' Info, space-separated and in call order.
        Assert.Null(CatalogData.Find("C1", "P1", "C2", "K1", mdb))
        Assert.Equal("C1 P1 C2 K1", LastError.Info)

        ' A second catalogue for the same contract is removed this time through the partner
        ' contract rather than the catalogue object.
        Assert.True(New GTicketCatalogue(pc, "<again/>").AddNew(True))
        Assert.True(pc.DeleteTicketCatalogue(True))
        Assert.False(pc.GetTicketCatalogue(mdb, New GTicketCatalogue))
    End Sub

    <Fact>
    Public Sub Contractor_StoredAsAddNewDoes_ReadForThePartnerContract()
        Dim mdb = StartOnSqlServer()
        Dim pc = NewPartnerContract("P1", "K1")
        ' The row is written as raw SQL in the form AddNew stores it: company codes C1 and C2,
        ' each paired with GESKI rather than the partner's or contract's own code, then the insert
        ' time and the XML.
        Assert.True(GGDta.ExecuteQuery("INSERT INTO Contractor VALUES ('C1', 'GESKI', 'C2', 'GESKI', '2024-05-06 07:08:09.000', '<contractor/>')"))
        Dim contractor As New GContractor
        Assert.True(pc.GetContractor(mdb, contractor))
        Assert.Equal("<contractor/>", contractor.Contractor.Value)
        Assert.Equal("K1", contractor.Contract_Code.Value)
        ' The stored time text, with its zero milliseconds, must read back as the same
        ' whole-second Date.
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), contractor.InsertDate.Value)
        Dim data = ContractorData.Find("C1", "P1", "C2", "K1", mdb)
        Assert.Equal({"C1", "P1", "C2", "K1", "<contractor/>"}, {data.PartnerCompanyCode, data.PartnerCode, data.ContractCompanyCode, data.ContractCode, data.Xml})
        ' One row for the two companies: another partner contract of theirs reads it too.
        Assert.Equal("P2", ContractorData.Find("C1", "P2", "C2", "K2", mdb).PartnerCode)
        ' Only the company codes match the row, so partner company C9 misses, and the miss records
        ' the four keys just as a catalogue miss does.
        Assert.Null(ContractorData.Find("C9", "P1", "C2", "K1", mdb))
        Assert.Equal("C9 P1 C2 K1", LastError.Info)

        ' Both overloads together: True only when the catalogue is there as well.
        Dim cat As New GTicketCatalogue
        contractor = New GContractor
        ' The contractor row already exists here but no catalogue does, so the overload that fills
        ' both still answers False.
        Assert.False(pc.GetTicketCatalogue(cat, contractor))
        Assert.True(New GTicketCatalogue(pc, "<catalogue/>").AddNew(True))
        Assert.True(pc.GetTicketCatalogue(cat, contractor))
        Assert.Equal("<catalogue/>", cat.Catalogue.Value)
        Assert.Equal("<contractor/>", contractor.Contractor.Value)

        ' Deleting the catalogue through the partner contract must also remove the contractor row,
        ' since the next find by the same keys expects Nothing.
        Assert.True(pc.DeleteTicketCatalogue(True))
        Assert.Null(ContractorData.Find("C1", "P1", "C2", "K1", mdb))
    End Sub

    <Fact>
    Public Sub CatalogueAndContractor_OnAccessDsn_Refuse()
        ' Without StartOnSqlServer the library stays on the Access DSN this test is named for.
        Assert.True(GGDta.Init())
        Dim mdb = OwnConnection()
        Dim pc = NewPartnerContract("P1", "K1")
        Dim catalogue As New GTicketCatalogue(pc, "<catalogue/>")
        ' On the Access DSN, AddNew refuses and sets the message checked next, and each read below
        ' answers False or Nothing.
        Assert.False(catalogue.AddNew(True))
        Assert.Equal("Only implemented on SQL SERVER database", LastError.message.Message)
        Assert.False(pc.GetTicketCatalogue(mdb, New GTicketCatalogue))
        Assert.Null(CatalogData.Find("C1", "P1", "C2", "K1", mdb))
        Assert.False(pc.GetContractor(mdb, New GContractor))
        Assert.Null(ContractorData.Find("C1", "P1", "C2", "K1", mdb))
        ' Deletes report success without deleting.
        Assert.True(catalogue.Delete(True))
        Assert.True(pc.DeleteTicketCatalogue(True))
        Dim rs As GBasic.GMDBResultSet = Nothing
        ' The UNION ALL is not in the parenthesised (SELECT ...) UNION (SELECT ...) form that
        ' GMDB.ToSQLite rewrites, so it runs as written. An empty result shows no row was written
        ' to either table.
        Assert.True(mdb.ExecuteQueryWithResultNoNbr("SELECT * FROM TicketCatalogue UNION ALL SELECT * FROM Contractor", rs))
        Assert.True(rs.EOF)
    End Sub

    <Fact>
    Public Sub PublishedTicket_WithProperties_StoredAndFound()
        Assert.True(GGDta.Init())
        Dim mdb = OwnConnection()
        Dim ticket = Publish(NewPartnerContract("P1", "K1"), "PR1", "Zone=A", "Days=3")
        Assert.InRange(ticket.InsertDate.Value, Now.AddMinutes(-1), Now)
        Dim found As New GPublishedTicket
        ' These are the keys as Publish stored them: company C1, partner C1/P1, contract C2/K1,
        ' ticket C1/T1, usage 2 (Publish's TicketUsage) and price group C1/G1.
        Assert.True(found.Find(S("C1"), S("C1"), S("P1"), S("C2"), S("K1"), S("C1"), S("T1"), 2, S("C1"), S("G1")))
        Assert.Equal(ticket.InternalRef.Value, found.InternalRef.Value)
        Assert.Equal({"PR1", "CC1", "PC1", "PCAT", "VCAT"}, {found.ProductID.Value, found.ConsumerCategoryID.Value, found.PriceCategoryID.Value, found.ProductCategoryID.Value, found.ValidityCategoryID.Value})
        Assert.Equal(CShort(1), found.TicketMinUnit)
        Assert.True(found.IsControlled.Value)
        ' The "s" format compares at whole seconds, so a fraction of a second lost in storage
        ' cannot fail the test.
        Assert.Equal(ticket.InsertDate.Value.ToString("s"), found.InsertDate.Value.ToString("s"))
        ' Pairs sorts the "key=value" texts, so Days=3 precedes Zone=A whatever order the rows
        ' come in. The overload without a connection must give the same pairs.
        Assert.Equal({"Days=3", "Zone=A"}, Pairs(found.GetProperties(mdb)))
        Assert.Equal({"Days=3", "Zone=A"}, Pairs(found.GetProperties()))
        ' A ticket that was never stored or found has no keys, so it reads no properties.
        Assert.Empty(New GPublishedTicket().GetProperties())
        Dim prop As New GPublishedProperty
        Assert.True(prop.Find(S("C1"), ticket.InternalRef, S("Zone")))
        Assert.Equal("A", prop.PValue.Value)
        Assert.False(New GPublishedProperty().Find(S("C1"), ticket.InternalRef, S("Price")))

        ' The same keys with usage 3 instead of 2 miss, and the miss is reported at information
        ' level with the not-found text.
        Assert.False(New GPublishedTicket().Find(S("C1"), S("C1"), S("P1"), S("C2"), S("K1"), S("C1"), S("T1"), 3, S("C1"), S("G1")))
        Assert.Equal(NotFound, LastError.message.Message)
        Assert.Equal(GBasic.GDeclaration.EErrorLevel.ErrInformation, LastError.Level)
    End Sub

    <Fact>
    Public Sub PublishedTickets_ReadForAPartnerContract()
        Dim mdb = StartOnSqlServer()
        Dim pc = NewPartnerContract("P1", "K1")
        Dim first = Publish(pc, "PR1", "Zone=A")
        Dim second = Publish(pc, "PR2")
        ' This ticket has the same product and consumer category as the first but price category
        ' PC2, so a lookup of PR1, CC1, PC1 must still give the first ticket.
        Publish(pc, "PR1", "CC1", "PC2", {})
        Dim ticket As New GPublishedTicket
        Assert.True(pc.GetPublishedTicket(S("PR1"), S("CC1"), S("PC1"), mdb, ticket))
        Assert.Equal(first.InternalRef.Value, ticket.InternalRef.Value)
        ticket = New GPublishedTicket
        Assert.True(pc.GetPublishedTicket(S("PR2"), S("CC1"), S("PC1"), ticket))
        Assert.Equal(second.InternalRef.Value, ticket.InternalRef.Value)
        ' Clearing the message lets the next assertion prove that the miss itself set the
        ' not-found text.
        LastError.message.Message = ""
        Assert.False(pc.GetPublishedTicket(S("PR9"), S("CC1"), S("PC1"), mdb, New GPublishedTicket))
        Assert.Equal(NotFound, LastError.message.Message)
        Dim all As New GCollectionGPublishedTicket
        Assert.True(pc.GetAllPublishedTicket(all))
        ' The result holds all three tickets of the contract, PR1 twice; it is sorted because the
        ' collection's own order is not what is checked.
        Assert.Equal({"PR1", "PR1", "PR2"}, all.Select(Function(t) t.ProductID.Value).OrderBy(Function(p) p))
        ' Contract K2 has no published tickets, and an empty read answers False.
        Assert.False(NewPartnerContract("P1", "K2").GetAllPublishedTicket(New GCollectionGPublishedTicket))

        ' GDataProxy looks up either by the partner contract or by separate code-and-company keys
        ' for partner and contract, each given code first, then company.
        Assert.Equal(first.InternalRef.Value, GDataProxy.GetPublishedTicket(pc, "PR1", "CC1", "PC1").InternalRef.Value)
        Dim partnerKey As New GBasic.GCodeAndCompany("P1", "C1"), contractKey As New GBasic.GCodeAndCompany("K1", "C2")
        Assert.Equal(second.InternalRef.Value, GDataProxy.GetPublishedTicket(partnerKey, contractKey, "PR2", "CC1", "PC1").InternalRef.Value)
        Assert.Null(GDataProxy.GetPublishedTicket(partnerKey, contractKey, "PR3", "CC1", "PC1"))
        ' A miss stays cached until Reset.
        Publish(pc, "PR3")
        Assert.Null(GDataProxy.GetPublishedTicket(pc, "PR3", "CC1", "PC1"))
        GDataProxy.Reset()
        Assert.NotNull(GDataProxy.GetPublishedTicket(pc, "PR3", "CC1", "PC1"))
        ' Categories (1, 23) and (12, 3): each lookup gives its own ticket.
        Dim oneAnd23 = Publish(pc, "PR4", "1", "23", {}), twelveAnd3 = Publish(pc, "PR4", "12", "3", {})
        Assert.Equal(oneAnd23.InternalRef.Value, GDataProxy.GetPublishedTicket(pc, "PR4", "1", "23").InternalRef.Value)
        Assert.Equal(twelveAnd3.InternalRef.Value, GDataProxy.GetPublishedTicket(pc, "PR4", "12", "3").InternalRef.Value)
    End Sub

    <Fact>
    Public Sub PublishedTicket_RetrieveAndRetrieveAll_OfACatalog()
        Dim mdb = StartOnSqlServer()
        ' This stores catalogue definitions for contracts K1 and K2; only K1 gets tickets below,
        ' so the K2 one stays empty.
        Dim catalog = StoreCatalog(NewPartnerContract("P1", "K1"), mdb)
        Dim empty = StoreCatalog(NewPartnerContract("P1", "K2"), mdb)
        ' New partner contract objects with the catalogue's keys publish in the order PR2, PR1,
        ' PR3.
        Publish(NewPartnerContract("P1", "K1"), "PR2", "Zone=B")
        Publish(NewPartnerContract("P1", "K1"), "PR1", "Zone=A", "Days=3")
        Publish(NewPartnerContract("P1", "K1"), "PR3")

        ' FullObjectTree loads the ticket's properties with it, while the ShallowObject read of
        ' the same ticket comes back with none.
        Dim full = PublishedTicket.Retrieve(catalog, "PR1", "CC1", "PC1", PersistenceDepthEnum.FullObjectTree, mdb)
        Assert.Equal({"T1", "C1", "G1"}, {full.TicketCode, full.TicketCompanyCode, full.PriceGroupCode})
        Assert.True(full.IsControlled)
        Assert.Equal(CShort(2), full.TicketUsage)
        Assert.Equal({"Days=3", "Zone=A"}, full.Properties.Select(Function(p) p.Key & "=" & p.Value).OrderBy(Function(p) p))
        Assert.Empty(PublishedTicket.Retrieve(catalog, "PR1", "CC1", "PC1", PersistenceDepthEnum.ShallowObject, mdb).Properties)
        Assert.Null(PublishedTicket.Retrieve(catalog, "PR9", "CC1", "PC1", PersistenceDepthEnum.FullObjectTree, mdb))

        Dim all = PublishedTicket.RetrieveAll(catalog, mdb).ToList()
        ' The tickets were published as PR2, PR1, PR3 but are expected as PR1, PR2, PR3, so
        ' RetrieveAll must return them in product order.
        Assert.Equal({"PR1", "PR2", "PR3"}, all.Select(Function(t) t.ProductId))
        Assert.Equal({"Days=3", "Zone=A"}, all(0).Properties.Select(Function(p) p.Key & "=" & p.Value).OrderBy(Function(p) p))
        Assert.Equal({"Zone=B"}, all(1).Properties.Select(Function(p) p.Key & "=" & p.Value))
        Assert.Empty(all(2).Properties)
        Assert.True(all(0).IsControlled)
        Assert.Empty(PublishedTicket.RetrieveAll(empty, mdb))
        ' Once the property table is dropped, RetrieveAll must throw DatabaseException rather than
        ' return tickets without properties.
        Assert.True(mdb.ExecuteQuery("DROP TABLE PublishedProperty"))
        Assert.Throws(Of DatabaseException)(Function() PublishedTicket.RetrieveAll(catalog, mdb))
    End Sub

    ''' <summary>Starts the library on an SQL Server DSN and gives a caller's own connection.</summary>
    Private Function StartOnSqlServer() As GBasic.GMDB
        ' This switches the library to the SQL Server DSN before the test opens its own connection
        ' on it.
        Library.StartOnSqlServer()
        Return OwnConnection()
    End Function

    ''' <summary>Partner C1/partner, contract C2/contract, credentials named after the contract.</summary>
    Private Function NewPartnerContract(partner As String, code As String) As GPartnerContract
        ' Credentials are ID, L and W followed by the contract code, so contracts K1 and K2 of one
        ' partner stay distinct for CatalogDefinition.Find.
        Return New GPartnerContract With {.Partner_CompanyCode = S("C1"), .Partner_Code = S(partner), .Contract_CompanyCode = S("C2"), .Contract_Code = S(code),
            .ClientID = S("ID" & code), .Login = S("L" & code), .Password = S("W" & code)}
    End Function

    ''' <summary>Stores the partner contract and its catalogue, and finds its definition by credentials.</summary>
    Private Function StoreCatalog(pc As GPartnerContract, mdb As GBasic.GMDB) As CatalogDefinition
        Assert.True(pc.AddNew(True))
        Assert.True(New GTicketCatalogue(pc, "<catalogue/>").AddNew(True))
        ' The definition is found by credentials, not by keys, so ClientID, Login and Password
        ' must reach the stored contract.
        Return CatalogDefinition.Find(pc.ClientID.Value, pc.Login.Value, pc.Password.Value, mdb)
    End Function

    ''' <summary>Publishes ticket T1 of company C1 for a product (categories CC1, PC1 unless given) with "key=value" properties.</summary>
    Private Function Publish(pc As GPartnerContract, product As String, ParamArray properties As String()) As GPublishedTicket
        Return Publish(pc, product, "CC1", "PC1", properties)
    End Function

    Private Function Publish(pc As GPartnerContract, product As String, consumerCategory As String, priceCategory As String, properties As String()) As GPublishedTicket
        ' Every ticket is T1 of company C1 with usage 2, minimum unit 1, price group C1/G1 and
        ' controlled, so tickets differ only in product, categories and properties.
        Dim ticket As New GPublishedTicket With {.CompanyCode = S("C1"), .Partner_CompanyCode = pc.Partner_CompanyCode, .Partner_Code = pc.Partner_Code,
            .Contract_CompanyCode = pc.Contract_CompanyCode, .Contract_Code = pc.Contract_Code, .ProductID = S(product), .ConsumerCategoryID = S(consumerCategory),
            .PriceCategoryID = S(priceCategory), .ProductCategoryID = S("PCAT"), .ValidityCategoryID = S("VCAT"), .TicketCompanyCode = S("C1"), .TicketCode = S("T1"),
            .TicketMinUnit = 1, .TicketUsage = 2, .PriceGroupCompanyCode = S("C1"), .PriceGroupCode = S("G1"), .IsControlled = New GBasic.GBBoolean(True)}
        ' Each property takes ticket.InternalRef after AddNew, which ties it to the ticket just
        ' stored.
        Assert.True(ticket.AddNew(True))
        For Each pair In properties
            ' "Zone=A" splits into Zone and A. A text with no "=" has no second part and throws at
            ' kv(1), and any text after a second "=" is dropped.
            Dim kv = pair.Split("="c)
            Assert.True(New GPublishedProperty With {.PublishedTicket_CompanyCode = ticket.CompanyCode, .PublishedTicket_InternalRef = ticket.InternalRef, .PKey = S(kv(0)), .PValue = S(kv(1))}.AddNew(True))
        Next
        Return ticket
    End Function

    ''' <summary>
    ''' Sorting makes the comparisons independent of the order in which the rows come back.
    ''' </summary>
    Private Shared Function Pairs(props As GCollectionGPublishedProperty) As String()
        Return props.Select(Function(p) p.PKey.Value & "=" & p.PValue.Value).OrderBy(Function(p) p).ToArray()
    End Function
End Class
