Imports FendeVo.FENDEVOFollowUp
Imports Xunit

''' <summary>
''' Follow-up: finding orders with a GOrderFilter and writing and searching the audit log.
''' Orders, contacts and attributes are stored through the library's own entity classes.
''' </summary>
Public Class FollowUpTests
    ''' <summary>
    ''' One connection serves the whole test: the seeding helpers write through it and Found passes
    ''' it to GetAllOrders, so the searches run on the same connection as the writes before them.
    ''' </summary>
    Private ReadOnly mdb As New GBasic.GMDB

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this runs before every test. Start has to come
    ''' first, because ConnectDB opens mdb on the DSN of the library that Start has just
    ''' initialised.
    ''' </summary>
    Public Sub New()
        Library.Start()
        Assert.True(GGDta.ConnectDB(mdb))
    End Sub

    ''' <summary>
    ''' Company C1. A100 (P1/K1): a sale of 2 x 10 to B2C contact "Muster" (order attribute COLOR=red,
    ''' contact attribute VIP=gold), not integrated. B200 (P2/K2): the cancellation of A100, integrated,
    ''' a ticket line valid from 2024-04-01 with one ticket (ID-777, PSN-9, error 5, attribute SEAT=12A)
    ''' for group "Alpine club". C300 (P1/K1): a line for B2B "Acme Ltd" with error 3 and attribute
    ''' GIFT=yes. D400 (P2) has no line, so it never shows.
    ''' </summary>
    Private Sub Seed()
        ' Every contact is stored in company C1, and orders refer to it only by its id text. CB2C
        ' is the header contact of A100 and D400, CB2B sits on C300's line and CGRP on B200's
        ' ticket.
        Dim b2c As New GB2CContact
        b2c.LastName.Value = "Muster"
        AddContact(b2c, "CB2C")
        ' The VIP attribute belongs to the contact, not to any order. The attribute test still
        ' expects it to find A100, whose header contact is CB2C.
        Assert.True(b2c.AddNewAttribute(New GContactAttribute(b2c, S("VIP"), S("gold")), mdb, True))
        Dim b2b As New GB2BContact
        b2b.Name.Value = "Acme Ltd"
        AddContact(b2b, "CB2B")
        Dim group As New GGroupContact
        group.Name.Value = "Alpine club"
        AddContact(group, "CGRP")

        ' A100 is the only order given confirmation, payment, seller and voucher values, so each
        ' of those criteria is expected to find it alone.
        Dim a = AddOrder("P1", "K1", "A100", #2024-03-10 10:00#, "CB2C")
        With a
            .ConfirmationNumber.Value = "CONF-1"
            .PaymentTransactionCode.Value = "PAY-1"
            .TicketSellerID.Value = "SELLER1"
            .VoucherNumber.Value = "V-1"
        End With
        Store(a)
        Dim oa As New GOrderAttribute
        ' The attribute is tied to the order through its InternalRef, which is read only after
        ' Store has added the header.
        oa.Order_InternalRef.Value = a.InternalRef.Value
        oa.AKey.Value = "COLOR"
        oa.StringValue.Value = "red"
        Assert.True(oa.AddNew(mdb, True))
        ' Price 10 times quantity 2 gives the OrderAmount of 20 that the first fact expects for
        ' A100. The line's contact is left empty.
        AddLine(a, "1", 10, 2, "")

        ' B200 has no header contact and points at A100 through CanceledOrderId. That link is the
        ' only thing that lets the OrderId filter "A100" return B200 as well. B200 is also the
        ' only order with an accounting date.
        Dim b = AddOrder("P2", "K2", "B200", #2024-03-12 09:00#, "")
        b.CanceledOrderId.Value = "A100"
        b.AccountingDate.Value = #2024-03-12#
        Store(b)
        ' The adjust callback runs after AddLine's defaults and before the line is stored. Its
        ' values replace the merchandise type, which leaves B200's line the only ticket
        ' reservation and the only line with a validity start.
        Dim ticketLine = AddLine(b, "1", 5, 1, "", adjust:=Sub(l)
                                                            l.OrderItemType = GOrderItem.OrderItemTypeEnum.EControlledTicket
                                                            l.OrderType = GDeclaration.EOrderType.ETicketReservation
                                                            l.ValidityStartDate.Value = #2024-04-01#
                                                        End Sub)
        ' The ticket names CGRP as its contact and carries error 5. So B200 is found by the
        ' group's name and counts as an order with an erroneous ticket, though its line has
        ' neither a contact nor an error.
        Dim ticket As New GTicketItem
        ticket.TicketItemID.Value = "T1"
        ticket.Contact_CompanyCode.Value = "C1"
        ticket.Contact_ContactID.Value = "CGRP"
        ticket.Identification.Value = "ID-777"
        ticket.PermissionSerialNumber.Value = "PSN-9"
        ticket.ErrorCode = 5
        Assert.True(ticketLine.AddNewTicketItem(ticket, mdb, True))
        Dim ta As New GTicketItemAttribute
        ' Order_InternalRef and OrderItemID are read from the ticket only after AddNewTicketItem
        ' has stored it, which fixes the order of these steps.
        ta.Order_InternalRef.Value = ticket.Order_InternalRef.Value
        ta.OrderItemID.Value = ticket.OrderItemID.Value
        ta.TicketItemID.Value = "T1"
        ta.AKey.Value = "SEAT"
        ta.StringValue.Value = "12A"
        Assert.True(ta.AddNew(mdb, True))

        ' C300 has no header contact. Its line supplies the B2B contact, error 3 and, below, the
        ' GIFT attribute.
        Dim c = AddOrder("P1", "K1", "C300", #2024-03-15 18:30#, "")
        Store(c)
        Dim errLine = AddLine(c, "1", 7, 1, "CB2B", adjust:=Sub(l) l.ErrorCode = 3)
        Dim la As New GOrderItemAttribute
        la.Order_InternalRef.Value = errLine.Order_InternalRef.Value
        ' "1" repeats the line id given to AddLine; together with the InternalRef it ties the
        ' attribute to that line.
        la.OrderItemID.Value = "1"
        la.AKey.Value = "GIFT"
        la.StringValue.Value = "yes"
        Assert.True(la.AddNew(mdb, True))

        ' D400 shares A100's order date and header contact but gets no line. Every expectation in
        ' this class leaves it out, so an order without lines is never found.
        Store(AddOrder("P2", "K2", "D400", #2024-03-10 10:00#, "CB2C"))
    End Sub

    ''' <summary>
    ''' All contacts go to company C1; the assert fails the test as soon as AddNew refuses one.
    ''' </summary>
    Private Sub AddContact(contact As GContact, id As String)
        contact.CompanyCode.Value = "C1"
        contact.ContactID.Value = id
        Assert.True(contact.AddNew(mdb, True))
    End Sub

    ''' <summary>
    ''' Builds only the header, with every key in company C1, and does not store it; callers hand
    ''' the result to Store. An empty contact leaves the order without a contact id.
    ''' </summary>
    Private Shared Function AddOrder(partner As String, contract As String, id As String, orderDate As Date, contact As String) As GOrder
        Dim o As New GOrder
        o.Partner_CompanyCode.Value = "C1"
        o.Partner_Code.Value = partner
        o.Contract_CompanyCode.Value = "C1"
        o.Contract_Code.Value = contract
        o.Contact_CompanyCode.Value = "C1"
        o.Contact_ContactID.Value = contact
        o.OrderID.Value = id
        o.OrderDate.Value = orderDate
        Return o
    End Function

    Private Sub Store(o As GOrder)
        Assert.True(o.AddNew(mdb, True))
    End Sub

    ''' <summary>
    ''' The defaults make a top-level merchandise sale, with MainOrderItemID "0" as the parent
    ''' value, as the paper-ticket case in OrderTests also uses it. adjust may override any of these
    ''' before AddNewOrderItem stores the line under o. The line is returned so callers can read its
    ''' stored keys.
    ''' </summary>
    Private Function AddLine(o As GOrder, id As String, price As Double, quantity As Integer, contact As String, Optional adjust As Action(Of GOrderItem) = Nothing) As GOrderItem
        Dim oi As New GOrderItem
        oi.OrderItemID.Value = id
        oi.MainOrderItemID.Value = "0"
        oi.Contact_CompanyCode.Value = "C1"
        oi.Contact_ContactID.Value = contact
        oi.TicketPrice.Value = price
        oi.Quantity = quantity
        oi.OperationType = GDeclaration.EOperationType.ESale
        oi.OrderItemType = GOrderItem.OrderItemTypeEnum.EMerchandise
        If adjust IsNot Nothing Then adjust(oi)
        Assert.True(o.AddNewOrderItem(oi, mdb, True))
        Return oi
    End Function

    ''' <summary>The order ids found, sorted, comma-separated.</summary>
    Private Function Found(filter As GOrderFilter) As String
        ' Sorting makes the text independent of the order GetAllOrders returns. Duplicates are
        ' kept, so "A100,B200" also proves each order came back once; no match gives "".
        Return String.Join(",", GOrderFilter.GetAllOrders(filter, mdb).Select(Function(v) v.Id.Value).OrderBy(Function(i) i))
    End Function

    ''' <summary>
    ''' A100's amount of 20 is 10 times 2, and B200's 5 is 5 times 1. B200 reads as ECancel although
    ''' AddLine stored its line as a sale. D400 is absent from the company-wide result.
    ''' </summary>
    <Fact>
    Public Sub GetAllOrders_FindsTheOrdersOfACompanyWithTheirViews()
        Seed()
        Dim views = GOrderFilter.GetAllOrders(New GOrderFilter With {.CompanyCode = "C1"})
        Assert.Equal("A100,B200,C300", String.Join(",", views.Select(Function(v) v.Id.Value).OrderBy(Function(i) i)))
        Dim a = views.Single(Function(v) v.Id.Value = "A100")
        Assert.Equal(20D, a.OrderAmount)
        Assert.False(a.IsIntegrated)
        Assert.Equal(GDeclaration.EOperationType.ESale, a.OperationType)
        Assert.Equal("P1", a.Partner.Value)
        Assert.Equal("K1", a.Contract.Value)
        Assert.Equal("CONF-1", a.ConfirmationNumber.Value)
        Assert.Equal("V-1", a.VoucherNumber.Value)
        Assert.Equal(#2024-03-10 10:00#, a.OrderDate.Value)
        ' Every seeded order was inserted during the test, so its InsertDate falls on today.
        Assert.Equal(Date.Today, a.InsertDate.Value.Date)
        Dim b = views.Single(Function(v) v.Id.Value = "B200")
        Assert.True(b.IsIntegrated)
        Assert.Equal(GDeclaration.EOperationType.ECancel, b.OperationType)
        Assert.Equal(5D, b.OrderAmount)
        Assert.Equal("", Found(New GOrderFilter With {.CompanyCode = "C2"}))
    End Sub

    <Fact>
    Public Sub OrderCriteria_EachNarrowsTheOrders()
        Seed()
        Assert.Equal("A100,B200", Found(New GOrderFilter With {.OrderId = "A100"}))
        ' "?" stands for exactly one character. "conf*" matching "CONF-1" shows that the patterns
        ' ignore case.
        Assert.Equal("C300", Found(New GOrderFilter With {.OrderId = "?300"}))
        Assert.Equal("A100", Found(New GOrderFilter With {.ConfirmationNumber = "conf*"}))
        Assert.Equal("A100", Found(New GOrderFilter With {.PaymentTransactionCode = "PAY-1"}))
        Assert.Equal("A100", Found(New GOrderFilter With {.TicketSellerId = "SELL*"}))
        Assert.Equal("A100", Found(New GOrderFilter With {.Voucher = "V-?"}))
        ' Catalog and Partner match the order's contract and partner keys. D400 shares B200's keys
        ' but has no line, so only B200 comes back.
        Assert.Equal("B200", Found(New GOrderFilter With {.Catalog = New GBasic.GCodeAndCompany("K2", "C1")}))
        Assert.Equal("A100,C300", Found(New GOrderFilter With {.Partner = New GBasic.GCodeAndCompany("P1", "C1")}))
        ' Criteria combine: with CompanyCode C2 nothing is found, even though the partner key
        ' itself names company C1.
        Assert.Equal("", Found(New GOrderFilter With {.CompanyCode = "C2", .Partner = New GBasic.GCodeAndCompany("P1", "C1")}))
        ' A value counts only together with its Specified flag. The last case sets ECancel without
        ' OperationTypeSpecified and gets all three orders back.
        Assert.Equal("B200", Found(New GOrderFilter With {.IntegrationStatusDone = True, .IntegrationStatusDoneSpecified = True}))
        Assert.Equal("A100,C300", Found(New GOrderFilter With {.IntegrationStatusDone = False, .IntegrationStatusDoneSpecified = True}))
        Assert.Equal("A100,C300", Found(New GOrderFilter With {.OperationType = GDeclaration.EOperationType.ESale, .OperationTypeSpecified = True}))
        Assert.Equal("B200", Found(New GOrderFilter With {.OperationType = GDeclaration.EOperationType.ECancel, .OperationTypeSpecified = True}))
        Assert.Equal("A100,B200,C300", Found(New GOrderFilter With {.OperationType = GDeclaration.EOperationType.ECancel}))
    End Sub

    <Fact>
    Public Sub DateCriteria_EachComparator_InvalidOneDropped()
        Seed()
        ' Order dates carry times yet are compared by day. "=" at midnight of A100's day still
        ' finds A100, and "<=" with B200's day includes B200 despite its morning time.
        Dim byOrderDate = Function(comparator As String, d As Date) Found(New GOrderFilter With {.OrderDate = d, .OrderDateSpecified = True, .OrderDateComparator = comparator})
        Assert.Equal("A100", byOrderDate("=", #2024-03-10#))
        Assert.Equal("B200,C300", byOrderDate("<>", #2024-03-10#))
        Assert.Equal("A100,B200", byOrderDate("<=", #2024-03-12#))
        Assert.Equal("A100", byOrderDate("<", #2024-03-12#))
        Assert.Equal("B200,C300", byOrderDate(">=", #2024-03-12#))
        Assert.Equal("C300", byOrderDate(">", #2024-03-13#))
        ' "=>" is no known comparator, so the criterion is dropped and the whole company comes
        ' back, just as "==" does for ValidFrom.
        Assert.Equal("A100,B200,C300", byOrderDate("=>", #2024-03-13#))
        ' Every seeded order was inserted today, so "=" finds all three and "<" finds none.
        Assert.Equal("A100,B200,C300", Found(New GOrderFilter With {.InsertDate = Date.Today, .InsertDateSpecified = True, .InsertDateComparator = "="}))
        Assert.Equal("", Found(New GOrderFilter With {.InsertDate = Date.Today, .InsertDateSpecified = True, .InsertDateComparator = "<"}))
        Assert.Equal("B200", Found(New GOrderFilter With {.AccountingDate = #2024-03-12#, .AccountingDateSpecified = True, .AccountingDateComparator = "="}))
        ' The date is a day before B200's accounting date. A100 and C300, which never had one set,
        ' pass "<=" and "<>" but fail "=". B200 passes only "<>".
        Dim byAccountingDate = Function(comparator As String) Found(New GOrderFilter With {.AccountingDate = #2024-03-11#, .AccountingDateSpecified = True, .AccountingDateComparator = comparator})
        Assert.Equal("", byAccountingDate("="))
        Assert.Equal("A100,C300", byAccountingDate("<="))
        Assert.Equal("A100,B200,C300", byAccountingDate("<>"))
    End Sub

    <Fact>
    Public Sub LineAndTicketCriteria_NarrowThroughTheirItems()
        Seed()
        ' Line criteria select an order through its lines. Only B200's line is a ticket
        ' reservation; the other lines keep GOrderItem's default order type, which the
        ' EProductOrder case expects to match.
        Assert.Equal("B200", Found(New GOrderFilter With {.OrderType = GDeclaration.EOrderType.ETicketReservation, .OrderTypeSpecified = True}))
        Assert.Equal("A100,C300", Found(New GOrderFilter With {.OrderType = GDeclaration.EOrderType.EProductOrder, .OrderTypeSpecified = True}))
        ' ">=" and "=" keep B200, whose line starts on exactly this day, while the strict ">"
        ' drops it.
        Assert.Equal("B200", Found(New GOrderFilter With {.ValidFrom = #2024-04-01#, .ValidFromSpecified = True, .ValidFromComparator = ">="}))
        Assert.Equal("", Found(New GOrderFilter With {.ValidFrom = #2024-04-01#, .ValidFromSpecified = True, .ValidFromComparator = ">"}))
        Assert.Equal("B200", Found(New GOrderFilter With {.ValidFrom = #2024-04-01#, .ValidFromSpecified = True, .ValidFromComparator = "="}))
        Assert.Equal("A100,B200,C300", Found(New GOrderFilter With {.ValidFrom = #2024-04-01#, .ValidFromSpecified = True, .ValidFromComparator = "=="}))
        ' Identification takes a wildcard against the ticket's ID-777. Permission serial numbers
        ' are compared as given, so "PSN-1" finds nothing.
        Assert.Equal("B200", Found(New GOrderFilter With {.Identification = "ID-7*"}))
        Assert.Equal("B200", Found(New GOrderFilter With {.PermissionSerialNumber = "PSN-9"}))
        Assert.Equal("", Found(New GOrderFilter With {.PermissionSerialNumber = "PSN-1"}))
    End Sub

    <Fact>
    Public Sub ClientName_FindsB2CB2BAndGroupContactsThroughOrderLineOrTicket()
        Seed()
        ' Name patterns ignore case and may start with a wildcard. The B2C contact sits on A100's
        ' header, the B2B contact on C300's line and the group on B200's ticket. A company filter
        ' of C2 hides even a matching name.
        Assert.Equal("A100", Found(New GOrderFilter With {.ClientName = "must*"}))
        Assert.Equal("C300", Found(New GOrderFilter With {.ClientName = "Acme*"}))
        Assert.Equal("B200", Found(New GOrderFilter With {.ClientName = "*club"}))
        Assert.Equal("", Found(New GOrderFilter With {.ClientName = "Nobody"}))
        Assert.Equal("", Found(New GOrderFilter With {.ClientName = "must*", .CompanyCode = "C2"}))
    End Sub

    <Fact>
    Public Sub Attributes_OfOrderLineTicketOrContact()
        Seed()
        ' Key and value must both match, so COLOR with blue finds nothing. Either one alone also
        ' works, and a value may use "?", as "12?" does for seat 12A. VIP reaches A100 through its
        ' header contact's attribute.
        Assert.Equal("A100", Found(New GOrderFilter With {.AttributeKey = "COLOR", .AttributeValue = "red"}))
        Assert.Equal("C300", Found(New GOrderFilter With {.AttributeKey = "GIFT"}))
        Assert.Equal("B200", Found(New GOrderFilter With {.AttributeValue = "12?"}))
        Assert.Equal("A100", Found(New GOrderFilter With {.AttributeKey = "VIP", .AttributeValue = "gold"}))
        Assert.Equal("", Found(New GOrderFilter With {.AttributeKey = "COLOR", .AttributeValue = "blue"}))
    End Sub

    <Fact>
    Public Sub WithErr_KeepsOrRemovesOrdersWithAnErroneousLineOrTicket()
        Seed()
        ' True keeps orders with an erroneous line (C300, error 3) or ticket (B200, error 5).
        ' False keeps only A100, whose line never had an error code set.
        Assert.Equal("B200,C300", Found(New GOrderFilter With {.CompanyCode = "C1", .WithErr = True, .WithErrSpecified = True}))
        Assert.Equal("A100", Found(New GOrderFilter With {.CompanyCode = "C1", .WithErr = False, .WithErrSpecified = True}))
    End Sub

    <Fact>
    Public Sub MoreThanAHundredOrders_ComeBackWhole()
        ' All 150 headers and lines are written inside one transaction on mdb, which
        ' EndTransaction(True) commits before the search.
        Assert.True(mdb.BeginTransaction())
        For i = 1 To 150
            Dim o = AddOrder("P1", "K1", "N" & i, #2024-01-01#, "")
            Store(o)
            AddLine(o, "1", 1, 1, "")
        Next
        Assert.True(mdb.EndTransaction(True))
        ' Distinct followed by a count of 150 shows that every stored order comes back, past a
        ' hundred results; a repeated id would not raise the count.
        Assert.Equal(150, GOrderFilter.GetAllOrders(New GOrderFilter With {.CompanyCode = "C1"}, mdb).Select(Function(v) v.Id.Value).Distinct().Count())
    End Sub

    <Fact>
    Public Sub AuditLog_StoresAndFindsEntriesNewestFirst()
        ' The sleeps spread the insert times apart, so the newest-first order of the three entries
        ' is fixed. The second entry is stored through GMAuditLog.AddNew instead of the entry's
        ' own AddNew.
        Assert.True(AddLog(GDeclaration.ELogType.EInfo, GDeclaration.EContractorService.ECancelItems, "P1", "K1", "<state>first</state>").AddNew(mdb, True))
        Threading.Thread.Sleep(20)
        Assert.True(New GMAuditLog().AddNew(AddLog(GDeclaration.ELogType.EError, GDeclaration.EContractorService.ECheckOnlineStatus, "P2", "K1", "second run failed"), mdb, True))
        Threading.Thread.Sleep(20)
        Assert.True(AddLog(GDeclaration.ELogType.EError, GDeclaration.EContractorService.ECancelItems, "P1", "K2", "third").AddNew(mdb, True))

        ' The State texts keep the order in which they are returned, unsorted, so each expectation
        ' also checks the newest-first ordering.
        Dim states = Function(filter As GAuditLogFilter) String.Join(",", GAuditLogFilter.GetAllAuditLogs(filter, mdb).Select(Function(l) l.State.Value))
        Assert.Equal("third,second run failed,<state>first</state>", states(New GAuditLogFilter))
        Dim all = GAuditLogFilter.GetAllAuditLogs(New GAuditLogFilter, mdb)
        Assert.Equal("P1", all(0).Partner_Code.Value)
        Assert.Equal("K2", all(0).Contract_Code.Value)
        Assert.Equal(GDeclaration.ELogType.EError, all(0).LogType)
        Assert.Equal(GDeclaration.EContractorService.ECancelItems, all(0).Service)
        Assert.Equal(Date.Today, all(0).InsertDate.Value.Date)
        Assert.Equal("third,second run failed", states(New GAuditLogFilter With {.Type = GDeclaration.ELogType.EError, .TypeSpecified = True}))
        Assert.Equal("third,<state>first</state>", states(New GAuditLogFilter With {.Service = GDeclaration.EContractorService.ECancelItems, .ServiceSpecified = True}))
        ' "*run*" finds only the second entry. "<" and ">" in a pattern are plain characters, and
        ' "2" finds nothing.
        Assert.Equal("second run failed", states(New GAuditLogFilter With {.State = "*run*"}))
        Assert.Equal("<state>first</state>", states(New GAuditLogFilter With {.State = "<state>*"}))
        Assert.Equal("", states(New GAuditLogFilter With {.State = "2"}))
        ' Partner and contract keys select by code within company C1: P1 owns the first and third
        ' entries, K1 the first and second.
        Assert.Equal("third,<state>first</state>", states(New GAuditLogFilter With {.PartnerKey = New GBasic.GCodeAndCompany("P1", "C1")}))
        Assert.Equal("second run failed,<state>first</state>", states(New GAuditLogFilter With {.ContractCode = New GBasic.GCodeAndCompany("K1", "C1")}))
        ' MaxCount 2 keeps the two newest entries only when MaxCountSpecified is set; without the
        ' flag the limit is ignored.
        Assert.Equal("third,second run failed", states(New GAuditLogFilter With {.MaxCount = 2, .MaxCountSpecified = True}))
        Assert.Equal("third,second run failed,<state>first</state>", states(New GAuditLogFilter With {.MaxCount = 2}))
        Assert.Equal("third,second run failed,<state>first</state>", states(New GAuditLogFilter With {.InsertDate = Date.Today, .InsertDateSpecified = True, .InsertDateComparator = "="}))
        Assert.Equal("", states(New GAuditLogFilter With {.InsertDate = Date.Today, .InsertDateSpecified = True, .InsertDateComparator = "<"}))
    End Sub

    ''' <summary>
    ''' Builds an unsaved entry with partner and contract in company C1; the caller chooses which
    ''' AddNew stores it.
    ''' </summary>
    Private Shared Function AddLog(type As GDeclaration.ELogType, service As GDeclaration.EContractorService, partner As String, contract As String, state As String) As GAuditLog
        Dim log As New GAuditLog With {.LogType = type, .Service = service}
        log.Partner_CompanyCode.Value = "C1"
        log.Partner_Code.Value = partner
        log.Contract_CompanyCode.Value = "C1"
        log.Contract_Code.Value = contract
        log.State.Value = state
        Return log
    End Function
End Class
