' Maps an in-memory order tree (order, attributes, order items, their sub-items, ticket items and
' their attributes) to database record objects and back. AddNew and Update first build a GOrder
' from the catalog's partner and contract keys, then walk the tree top-down, and each stops at the
' first write that returns False. When GCommit is set, the whole walk runs in one transaction on
' the given GMDB, and EndTransaction receives the overall result. The Retrieve functions locate a
' GOrder and pass it to RetrieveOrderTree, which copies its fields and, unless a shallow depth is
' requested, loads the attributes and main order items. Clone and HasErrors work only on the
' in-memory tree.
Imports GBasic
Imports GData

Namespace FENDEVOPersist
    Public Class Order

        Public Property Id As String
        Public Property ContactId As String
        Public Property [Date] As Date
        Public Property PaymentTransactionCode As String
        Public Property VoucherNumber As String
        Public Property TicketSellerId As String
        Public Property TicketSellerName As String
        Public Property CanceledId As String
        ''' <summary>
        ''' Stays Undefined until a caller sets it or RetrieveOrderTree copies the stored mode.
        ''' </summary>
        Public Property DeliveryMode As GDeclaration.EDeliveryMode = GDeclaration.EDeliveryMode.Undefined
        Public Property ConfirmationNumber As String

        ''' <summary>
        ''' Holds the main items. Each one may carry sub-items in its own OrderItems list, and
        ''' AddNew and Update walk the main items and their direct sub-items.
        ''' </summary>
        Public ReadOnly Property OrderItems As New List(Of AbstractOrderItem)()
        Public ReadOnly Property Attributes As New List(Of AbstractAttribute)()

        ''' <summary>
        ''' These four fields are filled only by RetrieveOrderTree and Clone. On a freshly
        ''' constructed order the keys are empty objects and the accounting date is null.
        ''' </summary>
        Private _accountingDate As New GBDate()
        Private _partnerKey As New GCodeAndCompany()
        Private _contractKey As New GCodeAndCompany()
        Private _insertDate As New GBDate()

        Public ReadOnly Property AccountingDate As Date
            Get
                Return _accountingDate.Value
            End Get
        End Property

        ''' <summary>
        ''' True once a stored accounting date exists. CreateDbOrder writes Now for local partners
        ''' and null for internet partners, so a reloaded local order reports True and a reloaded
        ''' internet order reports False.
        ''' </summary>
        Public ReadOnly Property IsIntegrated As Boolean
            Get
                Return Not _accountingDate.DateIsNull
            End Get
        End Property

        ''' <summary>
        ''' Returns a new GCodeAndCompany on each call, so changing the result does not change the
        ''' order's own key.
        ''' </summary>
        Public ReadOnly Property PartnerKey As GCodeAndCompany
            Get
                Return New GCodeAndCompany(_partnerKey.Code, _partnerKey.CompanyCode)
            End Get
        End Property

        Public ReadOnly Property ContractKey As GCodeAndCompany
            Get
                Return New GCodeAndCompany(_contractKey.Code, _contractKey.CompanyCode)
            End Get
        End Property

        ''' <summary>
        ''' Like the keys, the insert date is handed out as a new GBDate built from the stored
        ''' value.
        ''' </summary>
        Public ReadOnly Property InsertDate As GBDate
            Get
                Return New GBDate(_insertDate.Value)
            End Get
        End Property

        ''' <summary>
        ''' Marking the accounting date null makes IsIntegrated False until a stored date is loaded.
        ''' </summary>
        Public Sub New()
            _accountingDate.SetDateNull()
        End Sub

        ''' <summary>
        ''' Returns False when BeginTransaction fails or any insert fails. With GCommit False no
        ''' transaction is opened here, and the caller must act on a False result itself.
        ''' </summary>
        Public Shared Function AddNew(partner As GPartner, catalog As CatalogDefinition, order As Order, mdb As GMDB, GCommit As Boolean) As Boolean
            Dim returnValue As Boolean = True

            If GCommit Then
                ' If the transaction cannot begin, returnValue is False, so every write below is
                ' skipped. EndTransaction is still called with False.
                returnValue = mdb.BeginTransaction()
            End If

            Dim dbOrder As GOrder = CreateDbOrder(partner, catalog, order)
            If returnValue Then returnValue = dbOrder.AddNew(mdb, False)

            If returnValue Then
                For Each item As AbstractAttribute In order.Attributes
                    ' The attribute rows copy dbOrder.InternalRef, so they are built only after
                    ' the order row's AddNew has run.
                    Dim dbAttribute As GOrderAttribute = CreateDbAttribute(item, dbOrder)
                    returnValue = dbAttribute.AddNew(mdb, False)
                    If Not returnValue Then Exit For
                Next
            End If

            If returnValue Then
                For Each orderItem As AbstractOrderItem In order.OrderItems
                    Dim dbOrderItem As GOrderItem = CreateDbOrderItem(partner, orderItem)
                    ' "0" marks a main item. Each sub-item receives its parent's OrderItemID
                    ' instead, so a main item with Id "A1" gives its sub-items MainOrderItemID
                    ' "A1".
                    dbOrderItem.MainOrderItemID.Value = "0"
                    returnValue = StoreOrderItem(dbOrderItem, orderItem, partner, dbOrder, mdb)
                    If Not returnValue Then Exit For

                    For Each item As AbstractOrderItem In orderItem.OrderItems
                        Dim dbSubOrderItem As GOrderItem = CreateDbOrderItem(partner, item)
                        dbSubOrderItem.MainOrderItemID.Value = dbOrderItem.OrderItemID.Value
                        returnValue = StoreOrderItem(dbSubOrderItem, item, partner, dbOrder, mdb)
                        If Not returnValue Then Exit For
                    Next
                    ' The inner Exit For leaves only the sub-item loop, so this check is needed to
                    ' stop the outer loop too.
                    If Not returnValue Then Exit For
                Next
            End If

            ' Passing returnValue lets the transaction be settled according to whether every step
            ' above succeeded.
            If GCommit Then mdb.EndTransaction(returnValue)

            Return returnValue
        End Function

        ''' <summary>
        ''' Looks up the existing order row by its partner, contract and order IDs, then calls
        ''' Update on each main item and sub-item. The order row, attributes and ticket items are
        ''' not written by this method.
        ''' </summary>
        Public Shared Function Update(partner As GPartner, catalog As CatalogDefinition, order As Order, mdb As GMDB, GCommit As Boolean) As Boolean
            Dim returnValue As Boolean = True

            If GCommit Then
                returnValue = mdb.BeginTransaction()
            End If

            Dim dbOrder As GOrder = CreateDbOrder(partner, catalog, order)
            ' dbOrder is passed to Find as its last argument, and the InternalRef read from it
            ' afterwards is copied into every item below.
            If returnValue Then returnValue = GGlobal.MOrder.Find(dbOrder.Partner_CompanyCode, dbOrder.Partner_Code, dbOrder.Contract_CompanyCode, dbOrder.Contract_Code, dbOrder.OrderID, mdb, dbOrder)

            If returnValue Then
                For Each orderItem As AbstractOrderItem In order.OrderItems
                    Dim dbOrderItem As GOrderItem = CreateDbOrderItem(partner, orderItem)
                    ' Each item is tied to the found order through its InternalRef and marked as a
                    ' main item with MainOrderItemID "0", as in AddNew.
                    dbOrderItem.Order_InternalRef.Value = dbOrder.InternalRef.Value
                    dbOrderItem.MainOrderItemID.Value = "0"
                    returnValue = dbOrderItem.Update(mdb, False)
                    If Not returnValue Then Exit For

                    For Each item As AbstractOrderItem In orderItem.OrderItems
                        Dim dbSubOrderItem As GOrderItem = CreateDbOrderItem(partner, item)
                        dbSubOrderItem.Order_InternalRef.Value = dbOrder.InternalRef.Value
                        dbSubOrderItem.MainOrderItemID.Value = dbOrderItem.OrderItemID.Value
                        returnValue = dbSubOrderItem.Update(mdb, False)
                        If Not returnValue Then Exit For
                    Next
                    If Not returnValue Then Exit For
                Next
            End If

            If GCommit Then mdb.EndTransaction(returnValue)

            Return returnValue
        End Function

        ''' <summary>
        ''' Inserts one order item through dbOrder, then the item's attributes, then for a
        ''' TicketOrderItem each ticket item followed by that ticket's attributes. Returns False at
        ''' the first failed insert, and the remaining inserts are not attempted.
        ''' </summary>
        Private Shared Function StoreOrderItem(dbOrderItem As GOrderItem, orderItem As AbstractOrderItem, partner As GPartner, dbOrder As GOrder, mdb As GMDB) As Boolean
            Dim result As Boolean = dbOrder.AddNewOrderItem(dbOrderItem, mdb, False)

            If result Then
                For Each item As AbstractAttribute In orderItem.Attributes
                    Dim dbAttribute As GOrderItemAttribute = CreateDbAttribute(item, dbOrderItem)
                    result = dbAttribute.AddNew(mdb, False)
                    If Not result Then Exit For
                Next
            End If

            ' GetType() Is compares the exact runtime type, so only a TicketOrderItem itself, and
            ' not a derived type, gets its ticket items stored.
            If result And orderItem.GetType() Is GetType(TicketOrderItem) Then
                For Each ticketItem As TicketItem In DirectCast(orderItem, TicketOrderItem).TicketItems
                    Dim dbTicketItem As GTicketItem = CreateDbTicketItem(partner, ticketItem)
                    result = dbOrderItem.AddNewTicketItem(dbTicketItem, mdb, False)
                    If Not result Then Exit For

                    For Each item As AbstractAttribute In ticketItem.Attributes
                        ' The ticket attribute copies the key columns of dbTicketItem, so it is
                        ' built only after AddNewTicketItem has run for that ticket.
                        Dim dbAttribute As GTicketItemAttribute = CreateDbAttribute(item, dbTicketItem)
                        result = dbAttribute.AddNew(mdb, False)
                        If Not result Then Exit For
                    Next
                    ' Propagates a failure from the attribute loop out of the ticket loop.
                    If Not result Then Exit For
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' The three CreateDbAttribute overloads copy the same key, type, string and image values
        ''' and differ only in their key columns. Order attributes use InternalRef, item attributes
        ''' add OrderItemID, and ticket attributes also add TicketItemID.
        ''' </summary>
        Private Shared Function CreateDbAttribute(attribute As AbstractAttribute, order As GOrder) As GOrderAttribute
            Dim returnValue As New GOrderAttribute()

            With returnValue
                .Order_InternalRef.Value = order.InternalRef.Value
                .AKey.Value = attribute.Key
                .Type = attribute.GetAttributeType()
                .StringValue.Value = attribute.GetStringValue()
                .ImageValue = attribute.GetImageValue()
            End With

            Return returnValue
        End Function

        ''' <summary>
        ''' Reads the key columns from the stored order item. StoreOrderItem calls it only after
        ''' AddNewOrderItem has succeeded.
        ''' </summary>
        Private Shared Function CreateDbAttribute(attribute As AbstractAttribute, orderItem As GOrderItem) As GOrderItemAttribute
            Dim returnValue As New GOrderItemAttribute()

            With returnValue
                .Order_InternalRef.Value = orderItem.Order_InternalRef.Value
                .OrderItemID.Value = orderItem.OrderItemID.Value
                .AKey.Value = attribute.Key
                .Type = attribute.GetAttributeType()
                .StringValue.Value = attribute.GetStringValue()
                .ImageValue = attribute.GetImageValue()
            End With

            Return returnValue
        End Function

        Private Shared Function CreateDbAttribute(attribute As AbstractAttribute, ticketItem As GTicketItem) As GTicketItemAttribute
            Dim returnValue As New GTicketItemAttribute()

            With returnValue
                .Order_InternalRef.Value = ticketItem.Order_InternalRef.Value
                .OrderItemID.Value = ticketItem.OrderItemID.Value
                .TicketItemID.Value = ticketItem.TicketItemID.Value
                .AKey.Value = attribute.Key
                .Type = attribute.GetAttributeType()
                .StringValue.Value = attribute.GetStringValue()
                .ImageValue = attribute.GetImageValue()
            End With

            Return returnValue
        End Function

        ''' <summary>
        ''' Builds a ticket row whose contact company code comes from the partner, not from the
        ''' ticket item.
        ''' </summary>
        Private Shared Function CreateDbTicketItem(partner As GPartner, ticketItem As TicketItem) As GTicketItem
            Dim returnValue As New GTicketItem()

            With returnValue
                .ACReservationNumber.Value = ticketItem.ACReservationNumber
                .Contact_CompanyCode.Value = partner.CompanyCode.Value
                .Contact_ContactID.Value = ticketItem.ContactId
                .ErrorCode = ticketItem.ErrorCode
                .ErrorMessage.Value = ticketItem.ErrorMessage
                ' Identification keeps the empty string unless the type is not ENone. ToString is
                ' only called in that case.
                .Identification.Value = ""
                .IdentificationType = GetIdentificationType(ticketItem)

                If .IdentificationType <> GDeclaration.EIdentificationType.ENone Then
                    .Identification.Value = ticketItem.Identification.ToString()
                End If

                .PermissionSerialNumber.Value = ticketItem.PermissionSerialNumber
                .ACPermissionSerialNumber.Value = ticketItem.ACPermissionSerialNumber
                .ReservationNumber.Value = ticketItem.ReservationNumber
                .TicketItemID.Value = ticketItem.Id
                .TicketNumber = ticketItem.TicketNumber
                ' Every new ticket row starts not integrated and not canceled, whatever the
                ' in-memory ticket item holds.
                .IntegrationStatus = GDeclaration.EIntegrationStatus.ENone
                .IsCanceled.Value = False
            End With

            Return returnValue
        End Function

        ''' <summary>
        ''' Identification is classified by type. Nothing gives ENone, and a DataCarrierDescriptor
        ''' gives EDataCarrierDescriptor. A BarcodeIdentification gives EQRCodeIdentification when
        ''' its symbology is QR_Code and EBarcodeIdentification otherwise. Any other type reaches
        ''' the final ENone, so CreateDbTicketItem stores "" for it.
        ''' </summary>
        Private Shared Function GetIdentificationType(ticketItem As TicketItem) As GDeclaration.EIdentificationType
            If ticketItem.Identification Is Nothing Then
                Return GDeclaration.EIdentificationType.ENone
            ElseIf TypeOf ticketItem.Identification Is DataCarrierDescriptor Then
                Return GDeclaration.EIdentificationType.EDataCarrierDescriptor
            ElseIf TypeOf ticketItem.Identification Is BarcodeIdentification Then
                Dim barcodeIdentification As BarcodeIdentification = CType(ticketItem.Identification, BarcodeIdentification)

                If barcodeIdentification.Symbology = BarcodeSymbologyEnum.QR_Code Then
                    Return GDeclaration.EIdentificationType.EQRCodeIdentification
                Else
                    Return GDeclaration.EIdentificationType.EBarcodeIdentification
                End If
            End If

            Return GDeclaration.EIdentificationType.ENone
        End Function

        ''' <summary>
        ''' Fills the fields every item shares, then applies overrides for the exact types OrderItem
        ''' and TicketOrderItem. For any other type, Quantity and OrderItemType keep whatever
        ''' GOrderItem initialises them to.
        ''' </summary>
        Private Shared Function CreateDbOrderItem(partner As GPartner, orderItem As AbstractOrderItem) As GOrderItem
            Dim returnValue As New GOrderItem()

            With returnValue
                .OrderItemID.Value = orderItem.Id
                .ProductID.Value = orderItem.ProductId
                .Contact_CompanyCode.Value = partner.CompanyCode.Value
                .Contact_ContactID.Value = orderItem.ContactId
                .ConsumerCategoryID.Value = orderItem.ConsumerCategoryId
                .PriceCategoryID.Value = orderItem.PriceCategoryId
                .CanceledQuantity = 0
                .TicketPrice.Value = orderItem.TicketPrice
                .CurrencyCode.Value = orderItem.CurrencyCode
                .OrderType = orderItem.OrderType
                .IntegrationStatus = GDeclaration.EIntegrationStatus.ENone
                .OperationType = orderItem.OperationType

                ' These defaults of 0 and "" remain for ticket items. A merchandise OrderItem
                ' replaces them with its own error values below.
                .ErrorCode = 0
                .ErrorMessage.Value = ""
            End With

            If orderItem.GetType() Is GetType(OrderItem) Then
                Dim itm As OrderItem = CType(orderItem, OrderItem)

                returnValue.Quantity = itm.Quantity
                ' A merchandise item takes its own Quantity, while a ticket item's quantity is
                ' derived below.
                returnValue.OrderItemType = GOrderItem.OrderItemTypeEnum.EMerchandise

                With returnValue
                    .ReservationNumber.Value = itm.ReservationNumber
                    .ErrorCode = itm.ErrorCode
                    .ErrorMessage.Value = itm.ErrorMessage
                End With
            End If

            If orderItem.GetType() Is GetType(TicketOrderItem) Then
                Dim itm As TicketOrderItem = CType(orderItem, TicketOrderItem)

                With returnValue
                    ' The quantity is the number of ticket items, so a TicketOrderItem holding
                    ' three tickets is stored with Quantity 3.
                    .Quantity = itm.TicketItems.Count
                    ' The start date is cleared first and set only when ValidFromSpecified is
                    ' True, so ValidFrom is ignored otherwise.
                    .ValidityStartDate.SetDateNull()
                    If itm.ValidFromSpecified Then .ValidityStartDate.Value = itm.ValidFrom
                    .IsDepotTicket.Value = itm.IsDepotTicket
                    .OrderItemType = GOrderItem.OrderItemTypeEnum.EControlledTicket
                End With
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' All partner and contract keys come from the catalog. Contact_CompanyCode also takes the
        ''' catalog's partner company code.
        ''' </summary>
        Private Shared Function CreateDbOrder(partner As GPartner, catalog As CatalogDefinition, order As Order) As GOrder
            Dim dbOrder As New GOrder()

            With dbOrder
                .Contact_CompanyCode.Value = catalog.PartnerCompanyCode
                .Contact_ContactID.Value = order.ContactId
                .OrderID.Value = order.Id
                .Contract_Code.Value = catalog.ContractCode
                .Contract_CompanyCode.Value = catalog.ContractCompanyCode
                .Partner_Code.Value = catalog.PartnerCode
                .Partner_CompanyCode.Value = catalog.PartnerCompanyCode
                .OrderDate.Value = order.Date

                ' Internet partners get a null accounting date and local partners get the current
                ' time, which IsIntegrated later reads. For any other partner type the field keeps
                ' GOrder's default.
                Select Case partner.Type
                    Case GDeclaration.EPartnerType.EInternet
                        .AccountingDate.SetDateNull()
                    Case GDeclaration.EPartnerType.ELocal
                        .AccountingDate.Value = Now
                End Select

                .PaymentTransactionCode.Value = order.PaymentTransactionCode
                .ConfirmationNumber.Value = order.ConfirmationNumber
                .DeliveryMode = order.DeliveryMode
                .TicketSellerID.Value = order.TicketSellerId
                .TicketSellerName.Value = order.TicketSellerName
                .VoucherNumber.Value = order.VoucherNumber
                .CanceledOrderId.Value = order.CanceledId
            End With

            Return dbOrder
        End Function

        ''' <summary>
        ''' Convenience overload that uses GGlobal.MDB.
        ''' </summary>
        Public Shared Function RetrieveOrderOfItem(partnerCompanyCode As String, partnerCode As String, orderItemId As String, depth As PersistenceDepthEnum) As Order
            Return RetrieveOrderOfItem(partnerCompanyCode, partnerCode, orderItemId, depth, GGlobal.MDB)
        End Function

        Public Shared Function RetrieveOrderOfItem(partnerCompanyCode As String, partnerCode As String, orderItemId As String, depth As PersistenceDepthEnum, mdb As GMDB) As Order
            Dim order As GOrder = Nothing
            Dim orderItem As GOrderItem = Nothing

            ' Throws DatabaseException with GGlobal.Error when the query fails. A missing row, or
            ' more than one, returns Nothing.
            If GGlobal.MOrderItem.GetOrderItemData(partnerCode, partnerCompanyCode, orderItemId, mdb, order, orderItem) Then
                ' GetOrderItemData also fills orderItem, but only the owning order is used to
                ' build the tree.
                Return RetrieveOrderTree(order, depth, mdb)
            End If

            ' Reached whenever GetOrderItemData returns False. The exception carries
            ' GGlobal.Error.
            Throw New DatabaseException(GGlobal.Error)
        End Function

        Public Shared Function RetrieveFirstOrderById(catalog As CatalogDefinition, orderId As String, depth As PersistenceDepthEnum) As Order
            Return RetrieveFirstOrderById(catalog, orderId, depth, GGlobal.MDB)
        End Function

        Public Shared Function RetrieveFirstOrderById(catalog As CatalogDefinition, orderId As String, depth As PersistenceDepthEnum, mdb As GMDB) As Order
            Dim order As GOrder = Nothing

            ' Only the first match for the catalog's partner and contract keys is loaded. When
            ' none is found, Nothing is returned; a failed query throws DatabaseException.
            If GGlobal.MOrder.FindFirstByOrderId(catalog.PartnerCompanyCode, catalog.PartnerCode, catalog.ContractCompanyCode, catalog.ContractCode, orderId, mdb, order) = True Then
                ' RetrieveOrderTree returns Nothing if order is still Nothing at this point.
                Return RetrieveOrderTree(order, depth, mdb)
            End If

            Throw New DatabaseException(GGlobal.Error)
        End Function

        ''' <summary>
        ''' Unlike the other lookups, this one always uses GGlobal.MDB and never throws. A failed
        ''' Find returns Nothing, and so does any exception raised while building the tree,
        ''' including a DatabaseException.
        ''' </summary>
        Public Shared Function RetrieveOrderByInternalRef(internalRef As String, depth As PersistenceDepthEnum) As Order
            Dim order As New GOrder()

            If order.Find(New GBString(internalRef), GGlobal.MDB) = False Then
                Return Nothing
            End If

            Try
                Return RetrieveOrderTree(order, depth, GGlobal.MDB)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies the scalar fields and the private key and date fields. For any depth other than
        ''' ShallowObject it then loads the order attributes and the main order items, throwing
        ''' DatabaseException with GGlobal.Error when either query returns False.
        ''' </summary>
        Private Shared Function RetrieveOrderTree(order As GOrder, depth As PersistenceDepthEnum, mdb As GMDB) As Order
            If order Is Nothing Then Return Nothing
            Dim returnValue As New Order()

            returnValue.Id = order.OrderID.Value
            returnValue.ContactId = order.Contact_ContactID.Value
            returnValue.Date = order.OrderDate.Value
            returnValue.PaymentTransactionCode = order.PaymentTransactionCode.Value
            returnValue.ConfirmationNumber = order.ConfirmationNumber.Value
            returnValue.DeliveryMode = order.DeliveryMode
            returnValue.VoucherNumber = order.VoucherNumber.Value
            returnValue.TicketSellerId = order.TicketSellerID.Value
            returnValue.TicketSellerName = order.TicketSellerName.Value
            returnValue.CanceledId = order.CanceledOrderId.Value

            With returnValue
                ' A shared member of the class can write another instance's private fields. This
                ' is how a loaded order gets its keys, insert date and accounting date without
                ' public setters.
                ._accountingDate.Value = order.AccountingDate.Value
                ._partnerKey = New GCodeAndCompany(order.Partner_Code.Value, order.Partner_CompanyCode.Value)
                ._contractKey = New GCodeAndCompany(order.Contract_Code.Value, order.Contract_CompanyCode.Value)
                ._insertDate.Value = order.InsertDate.Value
            End With

            If depth = PersistenceDepthEnum.ShallowObject Then Return returnValue

            Dim orderAttributes As GGenericCollection(Of GOrderAttribute) = Nothing

            If GGlobal.MAttribute.GetAllOrderAttributes(order, mdb, orderAttributes) = False Then Throw New DatabaseException(GGlobal.Error)

            ' A successful query that leaves the collection Nothing adds no attributes.
            If orderAttributes IsNot Nothing Then
                For Each item As GOrderAttribute In orderAttributes
                    Dim attribute As AbstractAttribute = AbstractAttribute.GetAttributeTree(item.Type, item.AKey.Value, item.StringValue.Value, item.ImageValue)

                    ' Attributes for which GetAttributeTree returns Nothing are skipped.
                    If attribute IsNot Nothing Then returnValue.Attributes.Add(attribute)
                Next
            End If

            Dim orderItems As List(Of GOrderItem) = Nothing

            ' Only main items are queried. Their sub-items are left for GetOrderItemTree to load.
            If GGlobal.MOrderItem.GetAllMainOrderItems(order, mdb, orderItems) = False Then Throw New DatabaseException(GGlobal.Error)

            If orderItems IsNot Nothing Then
                For Each item As GOrderItem In orderItems
                    ' Each item is always loaded with FullObjectTree, so any depth other than
                    ' ShallowObject yields complete item trees.
                    Dim oi As AbstractOrderItem = AbstractOrderItem.GetOrderItemTree(item, PersistenceDepthEnum.FullObjectTree, mdb)
                    If oi IsNot Nothing Then returnValue.OrderItems.Add(oi)
                Next
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Copies the scalar values, creates new key and date objects, and fills the lists with
        ''' each item's and attribute's own Clone, so the copy shares no list, key or date object
        ''' with this order.
        ''' </summary>
        Public Function Clone() As Order
            Dim returnValue As New Order() With {
                .Id = Id,
                .ContactId = ContactId,
                .Date = Me.Date,
                .PaymentTransactionCode = PaymentTransactionCode,
                .VoucherNumber = VoucherNumber,
                .TicketSellerId = TicketSellerId,
                .TicketSellerName = TicketSellerName,
                .CanceledId = CanceledId,
                .DeliveryMode = DeliveryMode,
                .ConfirmationNumber = ConfirmationNumber
            }

            returnValue._accountingDate.Value = _accountingDate.Value
            returnValue._partnerKey = New GCodeAndCompany(_partnerKey.Code, _partnerKey.CompanyCode)
            returnValue._contractKey = New GCodeAndCompany(_contractKey.Code, _contractKey.CompanyCode)
            returnValue._insertDate.Value = _insertDate.Value

            ' Select is lazy, but AddRange enumerates it at once, so every item is cloned here.
            returnValue.OrderItems.AddRange(Me.OrderItems.Select(Function(item) item.Clone()))
            returnValue.Attributes.AddRange(Me.Attributes.Select(Function(attr) attr.Clone()))

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns True at the first merchandise OrderItem or ticket item whose SuccessfulFlag is
        ''' False. Only top-level items of these two exact types are checked, and sub-items and
        ''' other item types never make it True.
        ''' </summary>
        Public Function HasErrors() As Boolean
            If OrderItems Is Nothing Then Return False

            For Each orderItem As AbstractOrderItem In OrderItems
                If orderItem.GetType Is GetType(OrderItem) Then
                    If CType(orderItem, OrderItem).SuccessfulFlag = False Then Return True
                End If

                If orderItem.GetType Is GetType(TicketOrderItem) Then
                    Dim ticketOrderItem As TicketOrderItem = CType(orderItem, TicketOrderItem)

                    For Each ticketItem As TicketItem In ticketOrderItem.TicketItems
                        If ticketItem.SuccessfulFlag = False Then
                            Return True
                        End If
                    Next
                End If
            Next

            Return False
        End Function

    End Class

End Namespace
