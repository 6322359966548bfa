' Searches orders by optional criteria and returns them as GOrderView rows, building each SQL
' query by concatenation over the Order, OrderItem and TicketItem tables, their attribute tables
' and the contact tables. A caller fills the public fields, sets the matching ...Specified flag
' for each Boolean, Date or enum criterion, and calls GetAllOrders. That method first collects the
' internal refs of orders that pass the order-level criteria. Then, for each active domain (order
' item, ticket item, contact, attribute, error), it runs further queries whose key sets are
' combined with the running set through FilterManager's GetIntersect, GetUnion and GetMinus. The
' remaining keys are loaded into views in batches of at most 100. The private Get...Filter helpers
' return SQL fragments that begin with AND, so they can be appended after a WHERE 1=1 base clause.
Imports GBasic

Imports GDeclaration

Namespace FENDEVOFollowUp
    ''' <summary>
    ''' Holds the search criteria as public fields. A string criterion counts as absent when it is
    ''' null or empty. Boolean, Date and enum criteria need their ...Specified flag, because their
    ''' default values (False, the minimum Date, zero) cannot be told apart from a real choice.
    ''' </summary>
    Public Class GOrderFilter
        ''' <summary>
        ''' When non-empty, each query that collects keys is restricted to this company, on the
        ''' company column of the table it reads: Partner_CompanyCode for orders,
        ''' Contact_CompanyCode for items and contact attributes, and CompanyCode for contacts.
        ''' </summary>
        Public CompanyCode As String
        Public OrderId As String                    'OrderId et/ou CanceledOrderId
        Public ConfirmationNumber As String

        Public PaymentTransactionCode As String     'Domaine: Paiement
        Public TicketSellerId As String             'Domaine: Vente de billets
        Public Voucher As String                    'Domaine: Voucher

        ''' <summary>
        ''' When set, both CompanyCode and Code are compared for equality with the order's Contract
        ''' columns, so both members should be filled.
        ''' </summary>
        Public Catalog As GBasic.GCodeAndCompany     'Domaine: Tarif
        ''' <summary>
        ''' Compared with Partner_CompanyCode and Partner_Code. CompanyCode also tests
        ''' Partner_CompanyCode, so if both are set with different company codes, no order can
        ''' match.
        ''' </summary>
        Public Partner As GBasic.GCodeAndCompany     'Domaine: Partenaire

        'Mantis 44389 Intégration statut (traité/non traité)
        Public IntegrationStatusDone As Boolean
        ''' <summary>
        ''' IntegrationStatusDone has an effect only while this flag is True. True then keeps orders
        ''' whose AccountingDate is not the null date, and False keeps those whose AccountingDate is
        ''' the null date, which matches how IsIntegrated is derived in _GetOrderView.
        ''' </summary>
        Public IntegrationStatusDoneSpecified As Boolean = False
        '### Fin Mantis 44389

        Public OperationType As EOperationType
        ''' <summary>
        ''' With OperationType ESale, only orders without a CanceledOrderId pass; with ECancel, only
        ''' orders that have one. Any other value adds no condition.
        ''' </summary>
        Public OperationTypeSpecified As Boolean = False
        Public OrderDate As Date
        Public OrderDateSpecified As Boolean = False
        ''' <summary>
        ''' The comparator text is written into the SQL between the column and the date. If
        ''' FilterManager.IsComparatorValid rejects it, the date criterion is dropped even though
        ''' OrderDateSpecified is True.
        ''' </summary>
        Public OrderDateComparator As String

        Public InsertDate As Date
        Public InsertDateSpecified As Boolean = False
        ''' <summary>
        ''' Follows the same rules as OrderDateComparator, applied to O.InsertDate.
        ''' AccountingDateComparator works the same way on O.AccountingDate.
        ''' </summary>
        Public InsertDateComparator As String

        Public AccountingDate As Date
        Public AccountingDateSpecified As Boolean = False
        Public AccountingDateComparator As String

        Public OrderType As EOrderType
        ''' <summary>
        ''' Filters order items, not orders: an order's key comes back from the OrderItem query only
        ''' when one of its items has this OrderType.
        ''' </summary>
        Public OrderTypeSpecified As Boolean = False

        ''' <summary>
        ''' Identification and PermissionSerialNumber are matched on TicketItem rows, so they select
        ''' orders through their tickets.
        ''' </summary>
        Public Identification As String
        Public PermissionSerialNumber As String

        Public ValidFrom As Date
        Public ValidFromSpecified As Boolean = False
        ''' <summary>
        ''' Unlike the order dates, this comparator goes straight into the clause in
        ''' GetOrderItemFilter instead of through FilterManager.GetDateFilter.
        ''' </summary>
        Public ValidFromComparator As String

        ''' <summary>
        ''' Takes effect only while WithErrSpecified is True. True keeps only orders with an
        ''' erroneous ticket item or merchandise order item, and False removes those orders.
        ''' </summary>
        Public WithErr As Boolean
        Public WithErrSpecified As Boolean = False

        ''' <summary>
        ''' Searched in B2B, B2C and group contacts. For B2C contacts it is tried against five name
        ''' columns.
        ''' </summary>
        Public ClientName As String

        ''' <summary>
        ''' The key and the value are matched independently. Giving only one of them matches
        ''' attributes whatever the other holds, on orders, order items, ticket items and contacts
        ''' alike.
        ''' </summary>
        Public AttributeKey As String
        Public AttributeValue As String

#Region "Intercept"
        ''' <summary>
        ''' Any non-empty key or value switches on the attribute domain in GetAllOrders.
        ''' </summary>
        Private ReadOnly Property IsAttributeFilterSpecified As Boolean
            Get
                Return Not String.IsNullOrEmpty(AttributeKey) Or Not String.IsNullOrEmpty(AttributeValue)
            End Get
        End Property

        Private ReadOnly Property IsContactFilterSpecified As Boolean
            Get
                Return Not String.IsNullOrEmpty(ClientName)
            End Get
        End Property

        ''' <summary>
        ''' Either ticket criterion alone is enough to run the ticket-item domain.
        ''' </summary>
        Private ReadOnly Property IsTicketItemFilterSpecified As Boolean
            Get
                Return Not String.IsNullOrEmpty(Identification) Or Not String.IsNullOrEmpty(PermissionSerialNumber)
            End Get
        End Property

        ''' <summary>
        ''' True when ValidFrom or OrderType is flagged. If only ValidFrom is flagged and
        ''' IsComparatorValid rejects its comparator, GetOrderItemFilter adds nothing. The domain
        ''' then reduces the set to orders that have any OrderItem row for the company.
        ''' </summary>
        Private ReadOnly Property IsOrderItemFilterSpecified As Boolean
            Get
                Return ValidFromSpecified Or OrderTypeSpecified
            End Get
        End Property
#End Region

#Region "Shared Region"
        ''' <summary>
        ''' Runs the search against the shared GGlobal.MDB connection.
        ''' </summary>
        Public Shared Function GetAllOrders(filter As GOrderFilter) As List(Of GOrderView)
            Return GetAllOrders(filter, GGlobal.MDB)
        End Function

        ''' <summary>
        ''' Each domain query runs on its own, without the keys gathered so far, and only the
        ''' resulting dictionaries are combined in memory. So every active domain costs full
        ''' queries, however small the running set already is.
        ''' </summary>
        Public Shared Function GetAllOrders(filter As GOrderFilter, mdb As GBasic.GMDB) As List(Of GOrderView)
            Dim orders As Dictionary(Of String, String)

            'Commande
            'On récupère les commandes qui corresponde au critère (commande-client, date de commande, type de commande, ...)
            orders = GetAllOrdersWithFilter(filter, mdb)

            'Application des filtres des différents domaines
            'OrderItem
            If filter.IsOrderItemFilterSpecified Then
                Dim orderItemFilter As Dictionary(Of String, String)
                orderItemFilter = GetAllOrdersWithOrderItemFilter(filter, mdb)
                ' Example: order keys {A,B,C} and order-item keys {B,C,D} are passed to
                ' GetIntersect, leaving {B,C} for the next domain.
                orders = FilterManager.GetIntersect(orders, orderItemFilter)
            End If

            'TicketItem
            If filter.IsTicketItemFilterSpecified Then
                Dim ticketItemFilter As Dictionary(Of String, String)
                ticketItemFilter = GetAllOrdersWithTicketItemFilter(filter, mdb)
                orders = FilterManager.GetIntersect(orders, ticketItemFilter)
            End If

            'Contact
            If filter.IsContactFilterSpecified Then
                Dim contactfilter As Dictionary(Of String, String)
                Dim orderViaContact As Dictionary(Of String, String)
                Dim orderItemViaContact As Dictionary(Of String, String)
                Dim ticketItemViaContact As Dictionary(Of String, String)
                Dim ordersViaContact As Dictionary(Of String, String)

                ' Contacts are found first and then matched in memory against the contact columns
                ' of orders, order items and ticket items. An order qualifies through any one of
                ' the three links, hence the two unions before the intersection.
                contactfilter = GetAllContactsWithContactFilter(filter, mdb)
                orderViaContact = GetAllOrdersLinkedToContact(filter, contactfilter, mdb)
                orderItemViaContact = GetAllOrdersWithOrderItemLinkedToContact(filter, contactfilter, mdb)
                ticketItemViaContact = GetAllOrdersWithTicketItemLinkedToContact(filter, contactfilter, mdb)

                ordersViaContact = FilterManager.GetUnion(FilterManager.GetUnion(orderViaContact, orderItemViaContact), ticketItemViaContact)
                orders = FilterManager.GetIntersect(orders, ordersViaContact)
            End If


            If filter.IsAttributeFilterSpecified Then
                Dim orderItemViaAttribute As Dictionary(Of String, String)
                Dim ticketItemViaAttribute As Dictionary(Of String, String)
                Dim orderViaAttribute As Dictionary(Of String, String)
                Dim ordersViaAttributeContact As Dictionary(Of String, String)
                Dim AttributeFilterList As Dictionary(Of String, String)

                ' The attribute may sit on an order item, a ticket item, the order itself, or a
                ' contact linked in any of the three ways. Matching any of these qualifies the
                ' order.
                orderItemViaAttribute = GetAllOrdersWithOrderItemLinkedToAttribute(filter, mdb)
                ticketItemViaAttribute = GetAllOrdersWithTicketItemLinkedToAttribute(filter, mdb)
                orderViaAttribute = GetAllOrdersLinkedToAttribute(filter, mdb)

                ' Contacts here come from ContactAttribute rather than the name search, but they
                ' are turned into orders by the same three link queries as the contact domain.
                Dim contactfilter As Dictionary(Of String, String) = GetAllContactsWithAttributeFilter(filter, mdb)
                Dim orderViaContact As Dictionary(Of String, String) = GetAllOrdersLinkedToContact(filter, contactfilter, mdb)
                Dim orderItemViaContact As Dictionary(Of String, String) = GetAllOrdersWithOrderItemLinkedToContact(filter, contactfilter, mdb)
                Dim ticketItemViaContact As Dictionary(Of String, String) = GetAllOrdersWithTicketItemLinkedToContact(filter, contactfilter, mdb)
                ordersViaAttributeContact = FilterManager.GetUnion(FilterManager.GetUnion(orderViaContact, orderItemViaContact), ticketItemViaContact)

                AttributeFilterList = FilterManager.GetUnion(FilterManager.GetUnion(FilterManager.GetUnion(orderItemViaAttribute, ticketItemViaAttribute), orderViaAttribute), ordersViaAttributeContact)

                orders = FilterManager.GetIntersect(orders, AttributeFilterList)
            End If

            ' Example: with orders {A,B,C} and an item in error only on B, WithErr True leaves {B}
            ' and WithErr False leaves {A,C}.
            If filter.WithErrSpecified Then
                Dim ticketItemWithErr As Dictionary(Of String, String)
                Dim orderItemWithErr As Dictionary(Of String, String)
                Dim ErrFilterList As Dictionary(Of String, String)

                ' Ticket item errors count for any ticket. Order item errors count only for
                ' merchandise items.
                ticketItemWithErr = GetAllOrdersWithTicketItemErr(filter, mdb)
                orderItemWithErr = GetAllOrdersWithOrderItemErr(filter, mdb)
                ErrFilterList = FilterManager.GetUnion(ticketItemWithErr, orderItemWithErr)

                If filter.WithErr Then
                    orders = FilterManager.GetIntersect(orders, ErrFilterList)
                Else
                    orders = FilterManager.GetMinus(orders, ErrFilterList)
                End If
            End If

            '---------------------------------------------------------------------------
            '--------------------------Excécution de la requête--------------------------

            '---------------------------------------------------------------------------
            Return GetOrderView(orders, mdb)

        End Function

        ''' <summary>
        ''' Splits the keys into chunks of 100 so that each generated IN list stays bounded; for
        ''' example, 250 keys give calls with 100, 100 and 50 keys. ix counts from 1, so a chunk is
        ''' flushed after the 100th, 200th and later keys. With an exact multiple such as 200, the
        ''' last call receives an empty dictionary.
        ''' </summary>
        Private Shared Function GetOrderView(orders As Dictionary(Of String, String), mdb As GBasic.GMDB) As List(Of GOrderView)
            If (orders.Count > 100) Then
                Dim liste = New List(Of GOrderView)
                Dim batchOrders = New Dictionary(Of String, String)
                Dim ix As Integer = 1
                For Each key As String In orders.Keys
                    ' The value is the key itself; _GetOrderView reads only the keys.
                    batchOrders.Add(key, key)
                    If (ix Mod 100 = 0) Then
                        liste.AddRange(_GetOrderView(batchOrders, mdb))
                        batchOrders = New Dictionary(Of String, String)
                    End If
                    ix += 1
                Next
                liste.AddRange(_GetOrderView(batchOrders, mdb))
                Return liste
            Else
                Return _GetOrderView(orders, mdb)
            End If
        End Function

        ''' <summary>
        ''' Loads one view per order whose InternalRef is among the keys. The comma join with
        ''' OrderItem acts as an inner join, so an order with no OrderItem row yields no view even
        ''' though its key was selected. Its amount is the sum of TicketPrice times Quantity over
        ''' its items; for example, items 10×2 and 5×1 give 25.
        ''' </summary>
        Private Shared Function _GetOrderView(orders As Dictionary(Of String, String), mdb As GBasic.GMDB) As List(Of GOrderView)
            Dim result As GBasic.GMDBResultSet = Nothing
            Dim ov As GOrderView

            Dim orderViews As List(Of GOrderView) = New List(Of GOrderView)
            ' These two holders are reused for every row and are set by SQLToVB on each row before
            ' being read.
            Dim canceledOrderId As GBasic.GBString = New GBasic.GBString
            Dim accountingDate As GBasic.GBDate = New GBasic.GBDate


            '----- 1 - Requete pour les commandes
            Dim orderSql As String

            orderSql = "SELECT O.InternalRef, O.OrderId, O.ConfirmationNumber, O.VoucherNumber, O.Partner_Code, " &
            "O.Contract_Code, O.OrderDate, O.InsertDate, O.AccountingDate, O.CanceledOrderId"

            'Calcul du montant à partir des OrderItems
            orderSql &= ", SUM(OI.TicketPrice*OI.Quantity) as TotalAmount"
            orderSql &= " FROM [Order] as O, OrderItem as OI"
            orderSql &= " WHERE OI.Order_InternalRef= O.InternalRef"

            'Remplir la liste avec les références internes
            orderSql &= " AND O.InternalRef IN (''"
            ' The list opens with an empty literal so that each key can be appended with a leading
            ' comma. Keys go through GBString.VBtoSQL before being concatenated.
            For Each resultRef As String In orders.Keys
                orderSql += "," & GBString.VBtoSQL(resultRef)
            Next
            orderSql &= ")"

            ' Each non-aggregated selected column must also appear in the GROUP BY next to SUM, so
            ' a column added to the SELECT must be added here as well.
            orderSql &= " GROUP BY O.InternalRef, O.OrderId, O.ConfirmationNumber, O.VoucherNumber, O.Partner_Code, O.Contract_Code, " &
                         "O.OrderDate, O.InsertDate, O.AccountingDate, O.CanceledOrderId"

            ' If the query does not succeed, no view is built and an empty list is returned.
            If mdb.ExecuteQueryWithResultNoNbr(orderSql, result) Then
                While Not result.EOF
                    ov = New GOrderView()
                    With ov
                        .InternalRef.SQLToVB(result.rdoColumns("InternalRef").Value)
                        .Id.SQLToVB(result.rdoColumns("OrderId").Value)
                        .ConfirmationNumber.SQLToVB(result.rdoColumns("ConfirmationNumber").Value)
                        .VoucherNumber.SQLToVB(result.rdoColumns("VoucherNumber").Value)
                        .Contract.SQLToVB(result.rdoColumns("Contract_Code").Value)
                        .Partner.SQLToVB(result.rdoColumns("Partner_Code").Value)
                        .OrderDate.SQLToVB(result.rdoColumns("OrderDate").Value)
                        .InsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)
                        ' Assigned directly from the column value rather than through SQLToVB.
                        .OrderAmount = result.rdoColumns("TotalAmount").Value

                        canceledOrderId.SQLToVB(result.rdoColumns("CanceledOrderId").Value)
                        accountingDate.SQLToVB(result.rdoColumns("AccountingDate").Value)
                        ' An order counts as integrated once it has an accounting date; the
                        ' IntegrationStatusDone filter tests the same column.
                        .IsIntegrated = Not accountingDate.DateIsNull
                        ' IIf evaluates both branches and returns Object, which is converted here
                        ' to EOperationType. A null or empty CanceledOrderId means a sale.
                        .OperationType = IIf(String.IsNullOrEmpty(canceledOrderId.Value), EOperationType.ESale, EOperationType.ECancel)
                    End With

                    orderViews.Add(ov)

                    result.MoveNext()
                End While
            End If
            ' Closes the result set whether or not the query succeeded.
            If result IsNot Nothing Then result.Close()

            Return orderViews
        End Function

        ''' <summary>
        ''' Builds the base key set: the orders that pass GetOrderFilter, restricted to the partner
        ''' company when CompanyCode is set. Every key query names its key column ListKey before its
        ''' rows go to FilterManager.AddKey.
        ''' </summary>
        Private Shared Function GetAllOrdersWithFilter(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "SELECT O.InternalRef as ListKey"
            sqlQuery &= " FROM [Order] as O"
            ' WHERE 1=1 lets every later criterion start with AND, whichever criteria are present.
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND O.Partner_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetOrderFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Collects the refs of orders that have OrderItem rows meeting GetOrderItemFilter. The
        ''' company is checked on the item's Contact_CompanyCode, not on the order.
        ''' </summary>
        Private Shared Function GetAllOrdersWithOrderItemFilter(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "SELECT OI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM OrderItem as OI"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND OI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetOrderItemFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Collects the refs of orders that have TicketItem rows meeting GetTicketItemFilter, with
        ''' the company taken from the ticket's Contact_CompanyCode.
        ''' </summary>
        Private Shared Function GetAllOrdersWithTicketItemFilter(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "SELECT TI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM TicketItem as TI"
            sqlQuery &= " WHERE 1=1"


            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND TI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetTicketItemFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Returns contact ids, not order refs, for ContactAttribute rows that match the attribute
        ''' criteria; the caller maps them to orders.
        ''' </summary>
        Private Shared Function GetAllContactsWithAttributeFilter(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim contacts As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "SELECT Contact_ContactId as ListKey"
            sqlQuery &= " FROM ContactAttribute as CA"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND CA.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetAttributeFilter(filter, "CA")

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, contacts)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return contacts
        End Function


        ''' <summary>
        ''' Builds one query of three parenthesised SELECTs joined by UNION, which also merges ids
        ''' found in more than one contact table. The result holds contact ids for the name search.
        ''' </summary>
        Private Shared Function GetAllContactsWithContactFilter(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim contacts As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "(SELECT B2B.ContactId as ListKey"
            sqlQuery &= " FROM B2B_Contact as B2B"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND B2B.CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetB2BContactFilter(filter)
            sqlQuery &= ")"

            sqlQuery &= " UNION (SELECT B2C.ContactId as ListKey"
            sqlQuery &= " FROM B2C_Contact as B2C"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND B2C.CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetB2CContactFilter(filter)
            sqlQuery &= ")"


            sqlQuery &= " UNION (SELECT GC.ContactId as ListKey"
            sqlQuery &= " FROM Group_Contact as GC"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND GC.CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetGroupContactFilter(filter)
            sqlQuery &= ")"

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, contacts)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return contacts
        End Function

        ''' <summary>
        ''' Collects orders that own a ticket item whose ErrorCode differs from "0". No other ticket
        ''' criterion is applied.
        ''' </summary>
        Private Shared Function GetAllOrdersWithTicketItemErr(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            'Mantis 25188: Erreur de requête dans la ContactView d'Easy Follow-Up
            sqlQuery = "SELECT TI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [TicketItem] as TI"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND TI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= " AND TI.ErrorCode" & New GBString("0").VBtoSQLDiff

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Returns orders with at least one merchandise order item (EMerchandise) carrying an error
        ''' code.
        ''' </summary>
        Private Shared Function GetAllOrdersWithOrderItemErr(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            ' Unlike the other key queries, the company condition is added even when CompanyCode
            ' is empty, and the WHERE clause starts with it directly.
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            'Mantis 25188: Erreur de requête dans la ContactView d'Easy Follow-Up
            'Suite MANTIS 53210
            sqlQuery = "SELECT OI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [OrderItem] as OI"
            'Modification du critère (par sécurité + performance, la même chose est faite à partir de BO)
            sqlQuery &= " WHERE OI.Contact_CompanyCode" & New GBasic.GBString(filter.CompanyCode).VBtoSQLEgal
            ' Concatenating the enum writes its numeric value into the SQL.
            sqlQuery &= " AND OI.OrderItemType=" & GOrderItem.OrderItemTypeEnum.EMerchandise
            sqlQuery &= " AND OI.ErrorCode" & New GBString("0").VBtoSQLDiff

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Runs the order-level query again, this time also reading each order's contact, and keeps
        ''' the rows whose Contact_ContactId is a key of contactFilter. An empty contactFilter
        ''' returns an empty result without querying.
        ''' </summary>
        Private Shared Function GetAllOrdersLinkedToContact(filter As GOrderFilter, contactFilter As Dictionary(Of String, String), mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim result As GBasic.GMDBResultSet = Nothing
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim contactId As String

            If contactFilter.Count = 0 Then
                Return orders
            End If

            sqlQuery = "SELECT O.Contact_ContactId, O.InternalRef as ListKey"
            sqlQuery &= " FROM [Order] as O"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND O.Partner_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetOrderFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    ' Trimmed so that padded ids can still match, since ContainsKey on a
                    ' dictionary built with the default comparer is exact and case-sensitive.
                    contactId = result.rdoColumns("Contact_ContactId").Value.ToString.Trim
                    If contactFilter.ContainsKey(contactId) Then
                        FilterManager.AddKey(result, orders)
                    End If
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Ticket criteria are applied again, so a contact link counts only through tickets that
        ''' also meet them. DISTINCT removes repeated contact/order pairs.
        ''' </summary>
        Private Shared Function GetAllOrdersWithTicketItemLinkedToContact(filter As GOrderFilter, contactFilter As Dictionary(Of String, String), mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim result As GBasic.GMDBResultSet = Nothing
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim contactId As String

            If contactFilter.Count = 0 Then
                Return orders
            End If

            sqlQuery = "SELECT DISTINCT TI.Contact_ContactId, TI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [TicketItem] as TI"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND TI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetTicketItemFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    contactId = result.rdoColumns("Contact_ContactId").Value.ToString.Trim
                    If contactFilter.ContainsKey(contactId) Then
                        FilterManager.AddKey(result, orders)
                    End If
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Order-item criteria are applied again, so a contact link counts only through items that
        ''' also meet them, such as the OrderType or ValidFrom condition.
        ''' </summary>
        Private Shared Function GetAllOrdersWithOrderItemLinkedToContact(filter As GOrderFilter, contactFilter As Dictionary(Of String, String), mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim result As GBasic.GMDBResultSet = Nothing
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim contactId As String

            If contactFilter.Count = 0 Then
                Return orders
            End If

            sqlQuery = "SELECT DISTINCT OI.Contact_ContactId, OI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [OrderItem] as OI"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND OI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= GetOrderItemFilter(filter)

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    contactId = result.rdoColumns("Contact_ContactId").Value.ToString.Trim
                    If contactFilter.ContainsKey(contactId) Then
                        FilterManager.AddKey(result, orders)
                    End If
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Joins OrderItem to its attributes on both the order ref and the item id, so an attribute
        ''' is matched only on the item it belongs to.
        ''' </summary>
        Private Shared Function GetAllOrdersWithOrderItemLinkedToAttribute(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing

            sqlQuery = "SELECT OI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [OrderItem] as OI, [OrderItemAttribute] as OIA"
            sqlQuery &= " WHERE 1=1"


            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND OI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= " AND OI.Order_InternalRef= OIA.Order_InternalRef"
            sqlQuery &= " AND OI.OrderItemId= OIA.OrderItemId"

            sqlQuery &= GetAttributeFilter(filter, "OIA")

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Order-level attributes are joined on the order's internal ref alone.
        ''' </summary>
        Private Shared Function GetAllOrdersLinkedToAttribute(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing


            sqlQuery = "SELECT O.InternalRef as ListKey"
            sqlQuery &= " FROM [Order] as O, [OrderAttribute] as OA"
            sqlQuery &= " WHERE 1=1"

            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND O.Partner_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= " AND O.InternalRef= OA.Order_InternalRef"

            sqlQuery &= GetAttributeFilter(filter, "OA")

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Uses the same two-column join as for order items, between TicketItem and
        ''' TicketItemAttribute.
        ''' </summary>
        Private Shared Function GetAllOrdersWithTicketItemLinkedToAttribute(filter As GOrderFilter, mdb As GBasic.GMDB) As Dictionary(Of String, String)
            Dim orders As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim sqlQuery As String
            Dim result As GBasic.GMDBResultSet = Nothing


            sqlQuery = "SELECT TI.Order_InternalRef as ListKey"
            sqlQuery &= " FROM [TicketItem] as TI, [TicketItemAttribute] as TIA"
            sqlQuery &= " WHERE 1=1"


            If Not String.IsNullOrEmpty(filter.CompanyCode) Then
                sqlQuery &= " AND TI.Contact_CompanyCode" & New GBString(filter.CompanyCode).VBtoSQLEgal
            End If

            sqlQuery &= " AND TI.Order_InternalRef= TIA.Order_InternalRef"
            sqlQuery &= " AND TI.OrderItemId= TIA.OrderItemId"

            sqlQuery &= GetAttributeFilter(filter, "TIA")

            If mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) Then
                While Not result.EOF
                    FilterManager.AddKey(result, orders)
                    result.MoveNext()
                End While
            End If

            If result IsNot Nothing Then result.Close()
            Return orders
        End Function

        ''' <summary>
        ''' Each non-empty ticket criterion becomes a CreateSQLLimitation clause on the value passed
        ''' through TranslateLikeCriteria. When both are present, both must match on the same ticket
        ''' row.
        ''' </summary>
        Private Shared Function GetTicketItemFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""

            If Not String.IsNullOrEmpty(filter.Identification) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "TI.Identification", New GBString(filter.Identification).TranslateLikeCriteria(False), False)
            End If

            If Not String.IsNullOrEmpty(filter.PermissionSerialNumber) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "TI.PermissionSerialNumber", New GBString(filter.PermissionSerialNumber).TranslateLikeCriteria(False), False)
            End If

            Return tmp
        End Function

        Private Shared Function GetOrderItemFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""

            ' A validity date applies only to order items of type EControlledTicket. With an invalid
            ' comparator the whole date criterion is dropped.
            If (filter.ValidFromSpecified AndAlso FilterManager.IsComparatorValid(filter.ValidFromComparator)) Then
                ' The numeric value of EControlledTicket is written into the SQL.
                tmp &= " AND OI.OrderItemType=" & GOrderItem.OrderItemTypeEnum.EControlledTicket
                tmp &= " AND OI.ValidityStartDate" & filter.ValidFromComparator & New GBDate(filter.ValidFrom).DateVBtoSQL(GGDta.BaseType)
            End If

            ' Tested on the same item row as the ValidFrom clause, so together they require one
            ' item that meets both.
            If filter.OrderTypeSpecified Then
                tmp &= " AND OI.OrderType=" & filter.OrderType
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' TableAlias lets the same key and value criteria target OIA, TIA, OA or CA, each of which
        ''' is used here with AKey and StringValue columns.
        ''' </summary>
        Private Shared Function GetAttributeFilter(filter As GOrderFilter, TableAlias As String) As String
            Dim tmp As String = ""

            If Not String.IsNullOrEmpty(filter.AttributeKey) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, String.Format("{0}.AKey", TableAlias), New GBString(filter.AttributeKey).TranslateLikeCriteria(False), False)
            End If

            If Not String.IsNullOrEmpty(filter.AttributeValue) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, String.Format("{0}.StringValue", TableAlias), New GBString(filter.AttributeValue).TranslateLikeCriteria(False), False)
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' Applies the name criterion to B2B_Contact.Name.
        ''' </summary>
        Private Shared Function GetB2BContactFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""

            If Not String.IsNullOrEmpty(filter.ClientName) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2B.Name", New GBString(filter.ClientName).TranslateLikeCriteria(False), False)
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' Applies the name criterion to Group_Contact.Name.
        ''' </summary>
        Private Shared Function GetGroupContactFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""

            If Not String.IsNullOrEmpty(filter.ClientName) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "GC.Name", New GBString(filter.ClientName).TranslateLikeCriteria(False), False)
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' The five name columns are joined by OR inside parentheses, so one matching name part is
        ''' enough without loosening the surrounding AND conditions.
        ''' </summary>
        Private Shared Function GetB2CContactFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""
            Dim name As String

            name = New GBString(filter.ClientName).TranslateLikeCriteria(False)

            If Not String.IsNullOrEmpty(filter.ClientName) Then
                tmp &= " AND (" & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2C.LastName", name, False)
                tmp &= " OR " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2C.FirstName", name, False)
                tmp &= " OR " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2C.MiddleName", name, False)
                tmp &= " OR " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2C.AdditionalFirstName", name, False)
                tmp &= " OR " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "B2C.AdditionalLastName", name, False)
                tmp &= ")"
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' Holds the order-level criteria shared by GetAllOrdersWithFilter and
        ''' GetAllOrdersLinkedToContact; both read [Order] under the alias O.
        ''' </summary>
        Private Shared Function GetOrderFilter(filter As GOrderFilter) As String
            Dim tmp As String = ""

            'order specified
            If Not String.IsNullOrEmpty(filter.OrderId) Then
                ' Parentheses keep the OR local. The same criterion is matched against both the
                ' order id and the cancelled order id.
                tmp &= " AND (" & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.OrderId", New GBString(filter.OrderId).TranslateLikeCriteria(False), False)
                tmp &= " OR " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.CanceledOrderId", New GBString(filter.OrderId).TranslateLikeCriteria(False), False)
                tmp &= ")"
            End If
            ' Each date clause is added only when its flag is set and its comparator passes
            ' IsComparatorValid; GetDateFilter builds the clause.
            If (filter.OrderDateSpecified AndAlso FilterManager.IsComparatorValid(filter.OrderDateComparator)) Then
                tmp &= FilterManager.GetDateFilter(filter.OrderDateComparator, filter.OrderDate, "O.OrderDate")
            End If
            If (filter.InsertDateSpecified AndAlso FilterManager.IsComparatorValid(filter.InsertDateComparator)) Then
                tmp &= FilterManager.GetDateFilter(filter.InsertDateComparator, filter.InsertDate, "O.InsertDate")
            End If
            If (filter.AccountingDateSpecified AndAlso FilterManager.IsComparatorValid(filter.AccountingDateComparator)) Then
                tmp &= FilterManager.GetDateFilter(filter.AccountingDateComparator, filter.AccountingDate, "O.AccountingDate")
            End If

            If filter.Catalog IsNot Nothing Then
                tmp &= " AND O.Contract_CompanyCode" & New GBString(filter.Catalog.CompanyCode).VBtoSQLEgal
                tmp &= " AND O.Contract_Code" & New GBString(filter.Catalog.Code).VBtoSQLEgal
            End If

            If filter.Partner IsNot Nothing Then
                tmp &= " AND O.Partner_CompanyCode" & New GBString(filter.Partner.CompanyCode).VBtoSQLEgal
                tmp &= " AND O.Partner_Code" & New GBString(filter.Partner.Code).VBtoSQLEgal
            End If


            If Not String.IsNullOrEmpty(filter.PaymentTransactionCode) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.PaymentTransactionCode", New GBString(filter.PaymentTransactionCode).TranslateLikeCriteria(False), False)
            End If

            If Not String.IsNullOrEmpty(filter.Voucher) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.VoucherNumber", New GBString(filter.Voucher).TranslateLikeCriteria(False), False)
            End If

            If Not String.IsNullOrEmpty(filter.ConfirmationNumber) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.ConfirmationNumber", New GBString(filter.ConfirmationNumber).TranslateLikeCriteria(False), False)
            End If

            If Not String.IsNullOrEmpty(filter.TicketSellerId) Then
                tmp &= " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "O.TicketSellerId", New GBString(filter.TicketSellerId).TranslateLikeCriteria(False), False)
            End If

            ' Case Else is absent, so an OperationType other than these two adds nothing.
            If (filter.OperationTypeSpecified) Then
                Select Case filter.OperationType
                    Case EOperationType.ESale
                        tmp &= " AND O.CanceledOrderId IS NULL"
                    Case EOperationType.ECancel
                        tmp &= " AND O.CanceledOrderId IS NOT NULL"
                End Select
            End If

            'Mantis 44389 Intégration statut (traité/non traité)
            If (filter.IntegrationStatusDoneSpecified) Then
                Dim nullDate As New GBDate()
                nullDate.SetDateNull()

                ' Compares with = or <> against the SQL form of a GBDate set to null for
                ' GGDta.BaseType, rather than using IS NULL.
                tmp &= " AND O.AccountingDate" & IIf(filter.IntegrationStatusDone, "<>", "=").ToString & nullDate.DateVBtoSQL(GGDta.BaseType)
            End If
            '### Fin Mantis 44389


            Return tmp
        End Function
#End Region

    End Class
End Namespace
