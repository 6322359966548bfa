Imports FendeVo.FENDEVOPersist
Imports Xunit

''' <summary>Orders: store, read, update, cancel, delete, integrate.</summary>
Public Class OrderTests
    Implements IDisposable

    ''' <summary>
    ''' The test's own connection, opened in the constructor and closed in Dispose. Many calls pass
    ''' it; others use the overloads without a connection.
    ''' </summary>
    Private ReadOnly mdb As New GBasic.GMDB
    ''' <summary>
    ''' Internet partner WEB in company C1. Its orders read back as not integrated, unlike those of
    ''' the local SHOP partner that some tests create.
    ''' </summary>
    Private ReadOnly web As GPartner
    ''' <summary>
    ''' The catalogue definition found through WEB's contract KWEB and partner link; every Order
    ''' call for WEB takes it.
    ''' </summary>
    Private ReadOnly webCatalog As CatalogDefinition

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so every test gets a fresh library, opens mdb on
    ''' its DSN and sets up WEB with its catalogue. WEB must be stored before CatalogOf can link it.
    ''' </summary>
    Public Sub New()
        ' The catalogue a caller needs for an order is kept on SQL Server only.
        Library.StartOnSqlServer()
        Assert.True(GGDta.ConnectDB(mdb))
        web = NewPartner("WEB", EPartnerType.EInternet)
        webCatalog = CatalogOf(web)
    End Sub

    ''' <summary>
    ''' Closes the connection opened in the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mdb.Dispose()
    End Sub

    ''' <summary>
    ''' A full-tree round trip: the nine attributes, both lines, the sub-line and four tickets
    ''' compare equal through Dump, with the decimal attribute expected back as text. The contract
    ''' key KWEB is "K" plus WEB.
    ''' </summary>
    <Fact>
    Public Sub Store_OrderWithEveryPart_ReadsBackAsStored()
        Dim order = NewOrder("A1")
        Assert.True(Order.AddNew(web, webCatalog, order, mdb, True))
        Dim stored = Order.RetrieveFirstOrderById(webCatalog, "A1", PersistenceDepthEnum.FullObjectTree, mdb)
        Assert.Equal(Expected(order), Dump(stored))
        Assert.False(stored.IsIntegrated)
        Assert.Equal("WEB", stored.PartnerKey.Code)
        Assert.Equal("KWEB", stored.ContractKey.Code)
    End Sub

    ''' <summary>
    ''' The last argument False leaves the transaction to mdb. EndTransaction(False) discards the
    ''' first insert, so L1 can be added again, and only the committed copy is read back. That copy
    ''' reads as integrated, where WEB's orders do not.
    ''' </summary>
    <Fact>
    Public Sub Store_InCallersTransaction_LocalPartnersOrderIsIntegrated()
        Dim shop = NewPartner("SHOP", EPartnerType.ELocal)
        Dim shopCatalog = CatalogOf(shop)
        Assert.True(mdb.BeginTransaction())
        Assert.True(Order.AddNew(shop, shopCatalog, NewOrder("L1"), mdb, False))
        mdb.EndTransaction(False)
        Assert.Null(Order.RetrieveFirstOrderById(shopCatalog, "L1", PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.True(mdb.BeginTransaction())
        Assert.True(Order.AddNew(shop, shopCatalog, NewOrder("L1"), mdb, False))
        Assert.True(mdb.EndTransaction(True))
        Assert.True(Order.RetrieveFirstOrderById(shopCatalog, "L1", PersistenceDepthEnum.ShallowObject, mdb).IsIntegrated)
    End Sub

    ''' <summary>
    ''' The sub-line takes the goods line's id F1G, and a bare line F1X is added. AddNew then
    ''' returns False and all six tables stay empty, so no row of F1 remains.
    ''' </summary>
    <Fact>
    Public Sub Store_FailingStep_RollsBackTheWholeOrder()
        Dim order = NewOrder("F1")
        order.OrderItems(1).OrderItems(0).Id = "F1G"
        order.OrderItems.Add(New OrderItem With {.Id = "F1X"})
        Assert.False(Order.AddNew(web, webCatalog, order, mdb, True))
        For Each table In {"[Order]", "OrderAttribute", "OrderItem", "OrderItemAttribute", "TicketItem", "TicketItemAttribute"}
            Assert.Equal(0, Rows("SELECT * FROM " & table))
        Next
    End Sub

    ''' <summary>
    ''' RetrieveOrderOfItem is given the sub-line R1S and still returns the whole order R1. A
    ''' shallow read gives the header without lines or attributes. An unknown line id, another
    ''' partner code, an unknown id or an unknown InternalRef each give Nothing.
    ''' </summary>
    <Fact>
    Public Sub Retrieve_ByLineAndInternalRef_FullOrShallow_UnknownKeysGiveNothing()
        Dim order = NewOrder("R1")
        Assert.True(Order.AddNew(web, webCatalog, order, mdb, True))
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("R2"), mdb, True))
        Assert.Equal(Expected(order), Dump(Order.RetrieveOrderOfItem("C1", "WEB", "R1S", PersistenceDepthEnum.FullObjectTree)))
        Dim ref = InternalRef("R1")
        Assert.Equal(Expected(order), Dump(Order.RetrieveOrderByInternalRef(ref, PersistenceDepthEnum.FullObjectTree)))
        Dim header = Order.RetrieveOrderByInternalRef(ref, PersistenceDepthEnum.ShallowObject)
        Assert.Equal("R1", header.Id)
        Assert.Empty(header.OrderItems)
        Assert.Empty(header.Attributes)
        Assert.Null(Order.RetrieveOrderOfItem("C1", "WEB", "nope", PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.Null(Order.RetrieveOrderOfItem("C1", "SHOP", "R1S", PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.Null(Order.RetrieveFirstOrderById(webCatalog, "nope", PersistenceDepthEnum.FullObjectTree))
        Assert.Null(Order.RetrieveOrderByInternalRef("nope", PersistenceDepthEnum.FullObjectTree))
    End Sub

    ''' <summary>
    ''' The same rows are read through the entity classes: the header with its nine attributes and
    ''' intact image bytes, and all three lines. The sub-line E1S is among them, so GetAllOrderItems
    ''' lists lines flat. GetOrderItemData finds header and line from the line id alone.
    ''' </summary>
    <Fact>
    Public Sub Entities_ReadTheStoredRows()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("E1"), mdb, True))
        Dim header As New GOrder
        Assert.True(header.Find(S(InternalRef("E1"))))
        Assert.Equal("CNE1", header.ConfirmationNumber.Value)
        Dim attributes As GBasic.GGenericCollection(Of GOrderAttribute) = Nothing
        Assert.True(header.GetAllAttributes(attributes))
        Assert.Equal({1, 2, 3}, attributes.Single(Function(a) a.AKey.Value = "img").ImageValue)
        Assert.Equal(9, attributes.Count)
        Dim items As GCollectionGOrderItem = Nothing
        Assert.True(header.GetAllOrderItems(items))
        Assert.Equal("E1G E1S E1T", String.Join(" ", items.Select(Function(i) i.OrderItemID.Value).OrderBy(Function(i) i)))
        Dim day = items.Single(Function(i) i.OrderItemID.Value = "E1T")
        Dim tickets As New GBasic.GGenericCollection(Of GTicketItem)
        Assert.True(day.GetAllTicketItems(tickets))
        Assert.Equal(2, tickets.Count)
        Dim seat As GBasic.GGenericCollection(Of GTicketItemAttribute) = Nothing
        Assert.True(tickets.Single(Function(t) t.TicketItemID.Value = "E1T1").GetAllAttributes(seat))
        ' E1T1 has only the seat attribute, so this collection is read from index 1. The int 12
        ' comes back through StringValue as "12".
        Assert.Equal("seat=12", seat(1).AKey.Value & "=" & seat(1).StringValue.Value)
        Dim size As GBasic.GGenericCollection(Of GOrderItemAttribute) = Nothing
        Assert.True(items.Single(Function(i) i.OrderItemID.Value = "E1G").GetAllAttributes(size))
        Assert.Equal("L", size.Single().StringValue.Value)
        Dim line As GOrderItem = Nothing
        header = Nothing
        Assert.True(web.GetOrderItemData(S("E1G"), header, line))
        Assert.Equal("E1", header.OrderID.Value)
        Assert.Equal(2, line.Quantity)
        Assert.Equal("C1", line.Contact_CompanyCode.Value)
        Assert.False(WebLink().GetOrder(S("nope"), New GOrder))
    End Sub

    ''' <summary>
    ''' The ticket line comes with its two tickets and the sub-line I1S. A shallow read leaves both
    ''' empty, yet its cancellation item still has quantity 2, the number of tickets the line was
    ''' stored with.
    ''' </summary>
    <Fact>
    Public Sub RetrieveLine_ByIdOrPermission()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("I1"), mdb, True))
        Dim day = CType(AbstractOrderItem.Retrieve(web, "I1T", PersistenceDepthEnum.FullObjectTree), TicketOrderItem)
        Assert.Equal(2, day.TicketItems.Count)
        Assert.Equal("I1S", day.OrderItems.Single().Id)
        Assert.True(day.OrderItems(0).IsSubItem)
        Dim shallow = CType(AbstractOrderItem.Retrieve(web, "I1T", PersistenceDepthEnum.ShallowObject, mdb), TicketOrderItem)
        Assert.Empty(shallow.TicketItems)
        Assert.Empty(shallow.OrderItems)
        Assert.Equal(2, shallow.CreateCancelationItem(0, "").Quantity)
        Dim header As New GOrder
        Assert.True(WebLink().GetOrder(S("I1"), mdb, header))
        ' Two paper-ticket lines are added, one with parent "0" and one under I1T. Retrieve gives
        ' Nothing for the top-level one, and the full read shows neither, listing only I1G, I1T
        ' and I1S.
        For Each parent In {"0", "I1T"}
            Dim paper As New GOrderItem With {.OrderItemType = GOrderItem.OrderItemTypeEnum.EPaperTicket}
            paper.OrderItemID.Value = "I1P" & parent
            paper.MainOrderItemID.Value = parent
            Assert.True(header.AddNewOrderItem(paper, mdb, True))
        Next
        Assert.Null(AbstractOrderItem.Retrieve(web, "I1P0", PersistenceDepthEnum.FullObjectTree))
        Dim stored = Order.RetrieveFirstOrderById(webCatalog, "I1", PersistenceDepthEnum.FullObjectTree, mdb)
        Assert.Equal("I1G I1T I1S", String.Join(" ", stored.OrderItems.Select(Function(i) i.Id).Concat(stored.OrderItems(1).OrderItems.Select(Function(i) i.Id))))
        ' The permission number PI1S2 belongs to ticket I1S2, so its line I1S is found, but only
        ' for ESale. ECancel finds nothing, and so does Retrieve for the SHOP partner.
        Assert.Equal("I1S", AbstractOrderItem.RetrieveFromPermission(web, "PI1S2", EOperationType.ESale, PersistenceDepthEnum.FullObjectTree, mdb).Id)
        Assert.Null(AbstractOrderItem.RetrieveFromPermission(web, "PI1S2", EOperationType.ECancel, PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.Null(AbstractOrderItem.Retrieve(NewPartner("SHOP", EPartnerType.ELocal), "I1T", PersistenceDepthEnum.FullObjectTree))
    End Sub

    ''' <summary>
    ''' Update writes quantity, price and the sub-line's product, which read back equal to the
    ''' changed object. Inside the caller's transaction the call passes False, and the change shows
    ''' after the commit. An order never stored gives False.
    ''' </summary>
    <Fact>
    Public Sub Update_ChangesTheStoredLines_WithOrWithoutOwnTransaction()
        Dim order = NewOrder("U1")
        Assert.True(Order.AddNew(web, webCatalog, order, mdb, True))
        Dim goods = CType(order.OrderItems(0), OrderItem)
        goods.Quantity = 5
        goods.TicketPrice = 7D
        order.OrderItems(1).OrderItems(0).ProductId = "SNOW"
        Assert.True(Order.Update(web, webCatalog, order, mdb, True))
        Assert.Equal(Expected(order), Dump(Order.RetrieveFirstOrderById(webCatalog, "U1", PersistenceDepthEnum.FullObjectTree, mdb)))
        goods.Quantity = 6
        Assert.True(mdb.BeginTransaction())
        Assert.True(Order.Update(web, webCatalog, order, mdb, False))
        Assert.True(mdb.EndTransaction(True))
        Assert.Equal(6, CType(AbstractOrderItem.Retrieve(web, "U1G", PersistenceDepthEnum.ShallowObject), OrderItem).Quantity)
        Assert.False(Order.Update(web, webCatalog, NewOrder("U2"), mdb, True))
    End Sub

    ''' <summary>
    ''' Each entity update writes only its own rows: the header's voucher, the goods line's
    ''' reservation and one ticket's cancel flag. W2 keeps V1.
    ''' </summary>
    <Fact>
    Public Sub EntityUpdates_WriteTheirRows()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("W1"), mdb, True))
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("W2"), mdb, True))
        Dim header As New GOrder
        Assert.True(WebLink().GetOrder(S("W1"), mdb, header))
        header.VoucherNumber.Value = "V2"
        Assert.True(header.Update(True))
        Dim items As GCollectionGOrderItem = Nothing
        Assert.True(header.GetAllOrderItems(items))
        Dim goods = items.Single(Function(i) i.OrderItemID.Value = "W1G")
        goods.ReservationNumber.Value = "R9"
        Assert.True(goods.Update(True))
        goods.IntegrationStatus = EIntegrationStatus.ESale
        goods.ReservationNumber.Value = "not written"
        ' UpdateIntegrationStatus writes the status only. The reservation text set after the last
        ' Update is not stored, so R9 reads back.
        Assert.True(goods.UpdateIntegrationStatus(True))
        Dim tickets As New GBasic.GGenericCollection(Of GTicketItem)
        Assert.True(items.Single(Function(i) i.OrderItemID.Value = "W1T").GetAllTicketItems(mdb, tickets))
        ' The stored tickets are matched by TicketItemID, so the check holds whatever order the
        ' two tickets are read in.
        tickets(1).IsCanceled.Value = True
        Assert.True(tickets(1).Update(mdb, True))
        Dim stored = Order.RetrieveFirstOrderById(webCatalog, "W1", PersistenceDepthEnum.FullObjectTree, mdb)
        Assert.Equal("V2", stored.VoucherNumber)
        Dim line = CType(stored.OrderItems.Single(Function(i) i.Id = "W1G"), OrderItem)
        Assert.Equal("R9", line.ReservationNumber)
        Assert.Equal(EIntegrationStatus.ESale, line.IntegrationStatus)
        Dim storedTickets = CType(stored.OrderItems.Single(Function(i) i.Id = "W1T"), TicketOrderItem).TicketItems
        Assert.True(storedTickets.Single(Function(t) t.Id = tickets(1).TicketItemID.Value).IsCanceled)
        Assert.False(storedTickets.Single(Function(t) t.Id = tickets(2).TicketItemID.Value).IsCanceled)
        Assert.Equal("V1", Order.RetrieveFirstOrderById(webCatalog, "W2", PersistenceDepthEnum.ShallowObject, mdb).VoucherNumber)
    End Sub

    ''' <summary>
    ''' WEB's two calls each add 1 to C1G's canceled quantity, giving 2 and marking the two-item
    ''' line canceled. The second call passes False with no transaction open on mdb and still
    ''' counts. SHOP's call returns True but leaves WEB's line alone.
    ''' </summary>
    <Fact>
    Public Sub CancelLine_AddsToThePartnersLineOnly()
        Dim shop = NewPartner("SHOP", EPartnerType.ELocal)
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("C1"), mdb, True))
        Assert.True(OrderItem.UpdateCancelationData(web, "C1G", 1, mdb, True))
        Assert.True(OrderItem.UpdateCancelationData(web, "C1G", 1, mdb, False))
        Assert.True(OrderItem.UpdateCancelationData(shop, "C1G", 1, mdb, True))
        Dim goods = CType(AbstractOrderItem.Retrieve(web, "C1G", PersistenceDepthEnum.ShallowObject), OrderItem)
        Assert.Equal(2, goods.CanceledQuantity)
        Assert.True(goods.IsCanceled)
    End Sub

    ''' <summary>
    ''' WEB's call marks K1T1 canceled, while SHOP's call on K1T2 returns True yet marks nothing.
    ''' Delete then removes only K1T2's row, leaving one ticket on K1T and the sub-line's two
    ''' untouched.
    ''' </summary>
    <Fact>
    Public Sub CancelTicket_MarksThePartnersTicket_DeleteRemovesOne()
        Dim shop = NewPartner("SHOP", EPartnerType.ELocal)
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("K1"), mdb, True))
        Assert.True(TicketItem.UpdateCancelationData(web, "K1T1", mdb, True))
        Assert.True(TicketItem.UpdateCancelationData(shop, "K1T2", mdb, True))
        Dim day = CType(AbstractOrderItem.Retrieve(web, "K1T", PersistenceDepthEnum.FullObjectTree), TicketOrderItem)
        Assert.Equal("K1T1", day.TicketItems.Single(Function(t) t.IsCanceled).Id)
        Dim header As New GOrder
        Assert.True(WebLink().GetOrder(S("K1"), header))
        Dim items As GCollectionGOrderItem = Nothing
        Assert.True(header.GetAllOrderItems(items))
        Dim tickets As New GBasic.GGenericCollection(Of GTicketItem)
        Assert.True(items.Single(Function(i) i.OrderItemID.Value = "K1T").GetAllTicketItems(tickets))
        Assert.True(tickets.Single(Function(t) t.TicketItemID.Value = "K1T2").Delete(True))
        Assert.Equal(1, Rows("SELECT * FROM TicketItem WHERE OrderItemID='K1T'"))
        Assert.Equal(2, Rows("SELECT * FROM TicketItem WHERE OrderItemID='K1S'"))
    End Sub

    ''' <summary>
    ''' The cancellation order X1C is built from CreateCancelationItem of each top-level line and
    ''' reads back like any order. Every line is ECancel, the DAY line's price 30 becomes -30, and
    ''' no line keeps a sale id, since none starts with X1.
    ''' </summary>
    <Fact>
    Public Sub CancelationItems_AreStoredAsAnOrder()
        Dim sale = NewOrder("X1")
        Assert.True(Order.AddNew(web, webCatalog, sale, mdb, True))
        Dim cancel As New Order With {.Id = "X1C", .CanceledId = "X1", .Date = #5/7/2024#}
        For Each item In sale.OrderItems
            cancel.OrderItems.Add(item.CreateCancelationItem(3, "refund"))
        Next
        Assert.True(Order.AddNew(web, webCatalog, cancel, mdb, True))
        Dim stored = Order.RetrieveFirstOrderById(webCatalog, "X1C", PersistenceDepthEnum.FullObjectTree, mdb)
        Assert.Equal(Expected(cancel), Dump(stored))
        Assert.Equal("X1", stored.CanceledId)
        Assert.All(stored.OrderItems, Sub(i) Assert.Equal(EOperationType.ECancel, i.OperationType))
        Assert.Equal(-30D, stored.OrderItems.Single(Function(i) TypeOf i Is TicketOrderItem).TicketPrice)
        Assert.DoesNotContain(stored.OrderItems, Function(i) i.Id.StartsWith("X1"))
    End Sub

    ''' <summary>
    ''' N1T2 is a ticket of the main line, so it gives its own values: DAY, PN1T2, RN1T2 and
    ''' "01-N1-7" from the data-carrier descriptor ("01", "N1", 7). It has no main identifier.
    ''' </summary>
    <Fact>
    Public Sub ConsumptionIdentifier_OfMainAndSubLineTickets()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("N1"), mdb, True))
        Dim main = ConsumptionIdentifier.Retrieve(web, "N1T2", mdb)
        Assert.Equal("DAY PN1T2 RN1T2 01-N1-7", String.Join(" ", main.ProductId, main.PermissionSerialNumber, main.ReservationId, main.Identification.ToString()))
        Assert.Null(main.MainIdentifier)
        ' IntegrationStatus 1 is written straight into N1T2's row and shows as ESale on the main
        ' identifier of N1S1, which carries the same data-carrier descriptor as N1T2. N1S2, with a
        ' barcode, gets no main identifier. An unknown ticket or the SHOP partner gives Nothing.
        Assert.True(GGDta.ExecuteQuery("UPDATE TicketItem SET IntegrationStatus=1 WHERE TicketItemID='N1T2'"))
        Dim sub1 = ConsumptionIdentifier.Retrieve(web, "N1S1", mdb)
        Assert.Equal(EIntegrationStatus.ENone, sub1.IntegrationStatus)
        Assert.Equal(EIntegrationStatus.ESale, sub1.MainIdentifier.IntegrationStatus)
        Assert.Equal("SKI", sub1.ProductId)
        Assert.Equal("N1T2 DAY PN1T2 AN1T2 ARN1T2", String.Join(" ", sub1.MainIdentifier.TicketItemId, sub1.MainIdentifier.ProductId,
            sub1.MainIdentifier.PermissionSerialNumber, sub1.MainIdentifier.ACPermissionSerialNumber, sub1.MainIdentifier.ACReservationId))
        Assert.Null(ConsumptionIdentifier.Retrieve(web, "N1S2", mdb).MainIdentifier)
        Assert.Null(ConsumptionIdentifier.Retrieve(web, "nope", mdb))
        Assert.Null(ConsumptionIdentifier.Retrieve(NewPartner("SHOP", EPartnerType.ELocal), "N1S1", mdb))
    End Sub

    ''' <summary>
    ''' Each call maps one number of a ticket to its other, such as PP1T1 to AP1T1. On an unknown
    ''' number the call returns False and leaves number as the last successful call set it.
    ''' </summary>
    <Fact>
    Public Sub PermissionSerialNumbers_MapBothWays()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("P1"), mdb, True))
        Dim number As String = "untouched"
        Assert.True(GGDta.GetACPermissionSerialNumber(S("PP1T1"), mdb, number))
        Assert.Equal("AP1T1", number)
        Assert.True(GGDta.GetPermissionSerialNumber(S("AP1S2"), mdb, number))
        Assert.Equal("PP1S2", number)
        Assert.False(GGDta.GetACPermissionSerialNumber(S("nope"), mdb, number))
        Assert.False(GGDta.GetPermissionSerialNumber(S("nope"), mdb, number))
        Assert.Equal("PP1S2", number)
    End Sub

    ''' <summary>
    ''' DeleteOrder by InternalRef removes D1 with all its child rows. The "D2-%" filter expects
    ''' stored InternalRefs to start with the order id and a dash, and D2 still reads back whole.
    ''' </summary>
    <Fact>
    Public Sub DeleteOrder_RemovesItsRowsOnly()
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("D1"), mdb, True))
        Dim kept = NewOrder("D2")
        Assert.True(Order.AddNew(web, webCatalog, kept, mdb, True))
        Assert.True(GGDta.DeleteOrder(S(InternalRef("D1")), True))
        Assert.Null(Order.RetrieveFirstOrderById(webCatalog, "D1", PersistenceDepthEnum.FullObjectTree, mdb))
        For Each table In {"OrderAttribute", "OrderItem", "OrderItemAttribute", "TicketItem", "TicketItemAttribute"}
            Assert.Equal(0, Rows("SELECT * FROM " & table & " WHERE Order_InternalRef NOT LIKE 'D2-%'"))
        Next
        Assert.Equal(Expected(kept), Dump(Order.RetrieveFirstOrderById(webCatalog, "D2", PersistenceDepthEnum.FullObjectTree, mdb)))
    End Sub

    ''' <summary>
    ''' A second WEB partner in company C2 has its own catalogue. ResetSales for C1 removes S1 with
    ''' its rows and C1's audit entry, and leaves C2's order and entry.
    ''' </summary>
    <Fact>
    Public Sub ResetSales_RemovesTheCompanysOrdersAndAuditLog()
        Dim other = NewPartner("WEB", EPartnerType.EInternet, "C2")
        Dim otherCatalog = CatalogOf(other)
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("S1"), mdb, True))
        Assert.True(Order.AddNew(other, otherCatalog, NewOrder("S2"), mdb, True))
        For Each company In {"C1", "C2"}
            Dim log As New GAuditLog With {.State = S("state")}
            log.Partner_CompanyCode.Value = company
            Assert.True(log.AddNew(mdb, True))
        Next
        Assert.True(GGDta.ResetSales(S("C1"), True))
        Assert.Null(Order.RetrieveFirstOrderById(webCatalog, "S1", PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.Equal(0, Rows("SELECT * FROM TicketItemAttribute WHERE Order_InternalRef LIKE 'S1-%'"))
        Assert.NotNull(Order.RetrieveFirstOrderById(otherCatalog, "S2", PersistenceDepthEnum.FullObjectTree, mdb))
        Assert.Equal(1, Rows("SELECT * FROM AuditLog"))
        Assert.Equal(1, Rows("SELECT * FROM AuditLog WHERE Partner_CompanyCode='C2'"))
    End Sub

    <Fact>
    Public Sub IntegratedOrders_SumPerConfirmationAndDay()
        Dim shop = NewPartner("SHOP", EPartnerType.ELocal)
        Dim shopCatalog = CatalogOf(shop)
        For Each id In {"G1", "G2", "G3"}
            Dim order = NewOrder(id)
            If id <> "G3" Then order.ConfirmationNumber = "CN"
            Assert.True(Order.AddNew(shop, shopCatalog, order, mdb, True))
        Next
        Assert.True(Order.AddNew(web, webCatalog, NewOrder("G4"), mdb, True))
        Dim totals = GGDta.GetIntegratedOrder(S("C1"), New GBasic.GBDate(Today), New GBasic.GBDate(Today))
        Assert.Equal("CN 182 " & Today.ToString("d") & ",CNG3 91 " & Today.ToString("d"),
            String.Join(",", totals.OrderBy(Function(t) t.ConfirmationNumber.Value).Select(Function(t) t.ConfirmationNumber.Value & " " & t.TotalAmount & " " & t.AccountingDate.Value.ToString("d"))))
        Assert.Empty(GGDta.GetIntegratedOrder(S("C1"), New GBasic.GBDate(Today.AddDays(1)), New GBasic.GBDate(Today.AddDays(2))))
        Assert.Empty(GGDta.GetIntegratedOrder(S("C2"), New GBasic.GBDate(Today), New GBasic.GBDate(Today)))
    End Sub

    ' --- helpers ---

    Private Function NewPartner(code As String, type As EPartnerType, Optional company As String = "C1") As GPartner
        ' Stores the partner at once, without a connection; its type is the only setting, and it
        ' decides whether orders read back as integrated.
        Dim partner As New GPartner With {.Type = type}
        partner.CompanyCode.Value = company
        partner.Code.Value = code
        Assert.True(partner.AddNew(True))
        Return partner
    End Function

    ''' <summary>
    ''' The contract code is "K" plus the partner code. The link's login is company plus code, with
    ''' user and pw, which CatalogDefinition.Find then uses on mdb. WEB in C1 and WEB in C2
    ''' therefore get different logins.
    ''' </summary>
    Private Function CatalogOf(partner As GPartner) As CatalogDefinition
        Dim contract As New GContract
        contract.CompanyCode.Value = partner.CompanyCode.Value
        contract.Code.Value = "K" & partner.Code.Value
        Assert.True(contract.AddNew(True))
        Dim link As New GPartnerContract(partner, contract, S(partner.CompanyCode.Value & partner.Code.Value), S("user"), S("pw"))
        Assert.True(link.AddNew(True))
        Assert.True(New GTicketCatalogue(link, "<catalog/>").AddNew(True))
        Return CatalogDefinition.Find(partner.CompanyCode.Value & partner.Code.Value, "user", "pw", mdb)
    End Function

    ''' <summary>
    ''' Finds the link that the constructor created for WEB and KWEB in company C1.
    ''' </summary>
    Private Function WebLink() As GPartnerContract
        Dim link As New GPartnerContract
        Assert.True(link.Find(S("C1"), S("WEB"), S("C1"), S("KWEB")))
        Return link
    End Function

    ''' <summary>The stored order's InternalRef, as a caller finds it.</summary>
    Private Function InternalRef(id As String) As String
        Dim header As New GOrder
        Assert.True(WebLink().GetOrder(S(id), mdb, header))
        Return header.InternalRef.Value
    End Function

    ''' <summary>
    ''' Only the row count is used; the result set is dropped.
    ''' </summary>
    Private Shared Function Rows(sql As String) As Integer
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim count As Integer
        Assert.True(GGDta.ExecuteQueryWithResult(sql, result, count))
        Return count
    End Function

    ''' <summary>The dump of an order as it reads back: a decimal attribute comes back as its text.</summary>
    Private Shared Function Expected(order As Order) As String
        Return Dump(order).Replace("DecimalAttribute", "StringAttribute")
    End Function

    ''' <summary>An order with attributes of every kind, a merchandise line, a ticket line with two
    ''' tickets and a sub-line with two more; every id starts with the order's id.</summary>
    Private Shared Function NewOrder(id As String) As Order
        Dim order As New Order With {.Id = id, .ContactId = "CT1", .Date = #5/6/2024 7:08:09 AM#, .PaymentTransactionCode = "PAY" & id,
            .VoucherNumber = "V1", .TicketSellerId = "S1", .TicketSellerName = "Ann", .DeliveryMode = EDeliveryMode.Mail, .ConfirmationNumber = "CN" & id}
        order.Attributes.AddRange(New AbstractAttribute() {New StringAttribute("str", "text"), New IntAttribute("int", -42),
            New LongAttribute("long", 1L << 40), New ULongAttribute("ulong", ULong.MaxValue), New BooleanAttribute("bool", True),
            New DateAttribute("date", #6/1/2024#), New DateTimeAttribute("datetime", #6/1/2024 10:11:12 AM#),
            New DecimalAttribute("dec", 12.75D), New ImageAttribute("img", {1, 2, 3})})
        Dim goods As New OrderItem With {.Id = id & "G", .ProductId = "CAP", .ContactId = "CT1", .ConsumerCategoryId = "AD", .PriceCategoryId = "P1",
            .Quantity = 2, .TicketPrice = 10.5D, .CurrencyCode = "CHF", .OrderType = EOrderType.EProductOrder, .ReservationNumber = "R" & id}
        goods.Attributes.Add(New StringAttribute("size", "L"))
        Dim day = TicketLine(id & "T", "DAY", 30D)
        day.TicketItems.Add(Ticket(id & "T1", New BarcodeIdentification("Q" & id, BarcodeSymbologyEnum.QR_Code)))
        day.TicketItems.Add(Ticket(id & "T2", New DataCarrierDescriptor("01", id, 7)))
        day.TicketItems(0).Attributes.Add(New IntAttribute("seat", 12))
        Dim extra = TicketLine(id & "S", "SKI", 5D)
        extra.TicketItems.Add(Ticket(id & "S1", New DataCarrierDescriptor("01", id, 7)))
        extra.TicketItems.Add(Ticket(id & "S2", New BarcodeIdentification("B" & id, BarcodeSymbologyEnum.Interleaved_2Of5)))
        extra.Attributes.Add(New BooleanAttribute("extra", True))
        day.OrderItems.Add(extra)
        order.OrderItems.Add(goods)
        order.OrderItems.Add(day)
        Return order
    End Function

    ''' <summary>
    ''' Ticket lines are EUR ticket reservations valid from the same day and marked as depot
    ''' tickets; their quantity is left unset.
    ''' </summary>
    Private Shared Function TicketLine(id As String, product As String, price As Decimal) As TicketOrderItem
        Return New TicketOrderItem With {.Id = id, .ProductId = product, .ContactId = "CT1", .ConsumerCategoryId = "CH", .PriceCategoryId = "P2",
            .TicketPrice = price, .CurrencyCode = "EUR", .OrderType = EOrderType.ETicketReservation, .ValidFrom = #6/1/2024#,
            .ValidFromSpecified = True, .IsDepotTicket = True}
    End Function

    ''' <summary>
    ''' Every ticket's numbers derive from its id: N1T2 gets PN1T2, AN1T2, RN1T2 and ARN1T2, the
    ''' values that the consumption and permission tests expect.
    ''' </summary>
    Private Shared Function Ticket(id As String, identification As AbstractIdentification) As TicketItem
        Return New TicketItem With {.Id = id, .Identification = identification, .ContactId = "CT1", .PermissionSerialNumber = "P" & id,
            .ACPermissionSerialNumber = "A" & id, .ReservationNumber = "R" & id, .ACReservationNumber = "AR" & id, .TicketNumber = 7}
    End Function

    ''' <summary>The order tree as text, lines, tickets and attributes sorted by id or key.</summary>
    Private Shared Function Dump(order As Order) As String
        Dim text As New Text.StringBuilder
        text.AppendLine(String.Join("|", order.Id, order.ContactId, order.Date.ToString("s"), order.PaymentTransactionCode, order.VoucherNumber,
            order.TicketSellerId, order.TicketSellerName, order.CanceledId, order.DeliveryMode, order.ConfirmationNumber))
        DumpAttributes(text, order.Attributes)
        For Each item In order.OrderItems.OrderBy(Function(i) i.Id)
            DumpItem(text, item)
        Next
        Return text.ToString()
    End Function

    ''' <summary>
    ''' The type name comes first, so a line read back as another class gives different text. Goods
    ''' and ticket lines each add their own row, followed by the attributes, then the child lines
    ''' through recursion.
    ''' </summary>
    Private Shared Sub DumpItem(text As Text.StringBuilder, item As AbstractOrderItem)
        text.AppendLine(String.Join("|", item.GetType().Name, item.Id, item.ProductId, item.ContactId, item.ConsumerCategoryId,
            item.PriceCategoryId, item.TicketPrice, item.CurrencyCode, item.OrderType, item.OperationType))
        Dim goods = TryCast(item, OrderItem)
        If goods IsNot Nothing Then text.AppendLine(String.Join("|", goods.Quantity, goods.ReservationNumber, goods.ErrorCode, goods.ErrorMessage, goods.CanceledQuantity))
        Dim tickets = TryCast(item, TicketOrderItem)
        If tickets IsNot Nothing Then
            text.AppendLine(String.Join("|", tickets.Quantity, tickets.ValidFrom.ToString("s"), tickets.ValidFromSpecified, tickets.IsDepotTicket))
            For Each t In tickets.TicketItems.OrderBy(Function(i) i.Id)
                Dim barcode = TryCast(t.Identification, BarcodeIdentification)
                text.AppendLine(String.Join("|", t.Id, t.Identification?.GetType().Name, t.Identification?.ToString(), barcode?.Symbology, t.ContactId,
                    t.PermissionSerialNumber, t.ACPermissionSerialNumber, t.ReservationNumber, t.ACReservationNumber, t.ErrorCode, t.TicketNumber, t.IsCanceled))
                DumpAttributes(text, t.Attributes)
            Next
        End If
        DumpAttributes(text, item.Attributes)
        For Each child In item.OrderItems.OrderBy(Function(i) i.Id)
            DumpItem(text, child)
        Next
    End Sub

    ''' <summary>
    ''' Image bytes are written as Base64, so their contents take part in the comparison; every
    ''' other attribute uses ToString.
    ''' </summary>
    Private Shared Sub DumpAttributes(text As Text.StringBuilder, attributes As List(Of AbstractAttribute))
        For Each a In attributes.OrderBy(Function(x) x.Key)
            Dim image = TryCast(a, ImageAttribute)
            text.AppendLine(a.GetType().Name & " " & a.Key & "=" & If(image Is Nothing, a.ToString(), Convert.ToBase64String(image.Value)))
        Next
    End Sub
End Class
