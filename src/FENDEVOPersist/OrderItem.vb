' Models order items as a tree of main items with sub-items and attributes, loads that tree from
' database records and derives cancelation items from it. The shared Retrieve methods look up one
' record and pass it to GetOrderItemTree. That method picks the concrete class from the record
' type and copies the columns. At full depth it also loads attributes, ticket entries and
' sub-items, recursing for the sub-items. OrderItem covers merchandise and TicketOrderItem covers
' controlled tickets; each implements Clone, and CreateCancelationItem builds on Clone to make a
' negated copy for the cancel operation. A failed lookup of the item itself returns Nothing, while
' a failed query for its child data throws DatabaseException.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Serialization
Imports GDevice
Imports GBasic

Namespace FENDEVOPersist
    ''' <summary>
    ''' Base for both item kinds; sub-items in OrderItems are of this base type, so one tree can mix
    ''' merchandise and ticket items.
    ''' </summary>
    Public MustInherit Class AbstractOrderItem
        Public Property Id As String = ""
        Public Property ProductId As String = ""
        Public Property ContactId As String = ""
        Public Property ConsumerCategoryId As String = ""
        Public Property PriceCategoryId As String = ""
        Public Property Quantity As Integer = 0
        Public Property TicketPrice As Decimal = 0
        Public Property CurrencyCode As String = ""
        Public Property OrderType As EOrderType

        ''' <summary>
        ''' Type of this Item for a Sale or Cancelation
        ''' </summary>
        Public Property OperationType As EOperationType = EOperationType.ESale

        ''' <summary>
        ''' Filled by GetOrderItemTree only for a main item loaded at full depth; the list reference
        ''' is read-only, so callers change its content but never replace it.
        ''' </summary>
        Public ReadOnly Property OrderItems As New List(Of AbstractOrderItem)
        Public ReadOnly Property Attributes As New List(Of AbstractAttribute)

        ''' <summary>
        ''' Set only inside GetOrderItemTree from the record's main item id; neither Clone sets it,
        ''' so a clone reports False.
        ''' </summary>
        Private _isSubItem As Boolean
        Public ReadOnly Property IsSubItem As Boolean
            Get
                Return _isSubItem
            End Get
        End Property

        Public Property IntegrationStatus As EIntegrationStatus


        Public MustOverride Function Clone() As AbstractOrderItem
        Public MustOverride Function CreateCancelationItem(errorCode As Integer, errorMessage As String) As AbstractOrderItem

        ''' <summary>
        ''' Retrieve OrderItem of the OrderPermission
        ''' </summary>
        Public Shared Function RetrieveFromPermission(partner As GPartner, permissionSerialNumber As String, operationType As EOperationType, depth As PersistenceDepthEnum, mdb As GMDB) As AbstractOrderItem
            ' Returns Nothing when no record matches the permission serial number and operation
            ' type, rather than throwing; a found record is then expanded to the requested depth.
            Dim dbItem As New GOrderItem()
            If Not GGlobal.MOrderItem.GetOrderItemFromPermission(partner, New GBString(permissionSerialNumber), operationType, mdb, dbItem) Then
                Return Nothing
            End If

            Return GetOrderItemTree(dbItem, depth, mdb)
        End Function

        ''' <summary>
        ''' Retrieve OrderItem by its id
        ''' </summary>
        Public Shared Function Retrieve(partner As GPartner, orderItemId As String, depth As PersistenceDepthEnum) As AbstractOrderItem
            ' Runs the lookup against the global connection GGlobal.MDB.
            Return Retrieve(partner, orderItemId, depth, GGlobal.MDB)
        End Function

        ''' <summary>
        ''' Retrieve OrderItem by its id
        ''' </summary>
        Public Shared Function Retrieve(partner As GPartner, orderItemId As String, depth As PersistenceDepthEnum, mdb As GMDB) As AbstractOrderItem
            Dim dbItem As New GOrderItem()
            ' A failed lookup yields Nothing, so callers must check the result before use.
            If Not GGlobal.MOrderItem.GetOrderItem(partner, New GBString(orderItemId), mdb, dbItem) Then
                Return Nothing
            End If

            Return GetOrderItemTree(dbItem, depth, mdb)
        End Function

        ''' <summary>
        ''' Returns a full OrderItem tree
        ''' </summary>
        Friend Shared Function GetOrderItemTree(dbItem As GOrderItem, depth As PersistenceDepthEnum, mdb As GMDB) As AbstractOrderItem
            ' A missing record gives Nothing, which callers and the recursive sub-item loop below
            ' can skip.
            If dbItem Is Nothing Then Return Nothing

            ' Erstellen des Ergebnisobjektes
            Dim result As AbstractOrderItem = Nothing
            ' Any other item type gives Nothing, and the lists that load items skip it.
            Select Case dbItem.OrderItemType
                Case GOrderItem.OrderItemTypeEnum.EMerchandise
                    result = New OrderItem()
                Case GOrderItem.OrderItemTypeEnum.EControlledTicket
                    result = New TicketOrderItem()
            End Select
            If result Is Nothing Then Return Nothing

            ' Quantity is assigned through the base type, so for a TicketOrderItem it lands in the
            ' stored base value, not in the read-only ticket count.
            With result
                .Id = dbItem.OrderItemID.Value
                .ProductId = dbItem.ProductID.Value
                .ContactId = dbItem.Contact_ContactID.Value
                .ConsumerCategoryId = dbItem.ConsumerCategoryID.Value
                .PriceCategoryId = dbItem.PriceCategoryID.Value
                .Quantity = dbItem.Quantity
                .TicketPrice = dbItem.TicketPrice.Value
                .CurrencyCode = dbItem.CurrencyCode.Value
                .OrderType = dbItem.OrderType
                .IntegrationStatus = dbItem.IntegrationStatus
                .OperationType = dbItem.OperationType

                ' Ableiten, ob es sich um ein SubItem handelt
                ._isSubItem = dbItem.MainOrderItemID.Value <> "0"

                ' Load Attributes
                If depth = PersistenceDepthEnum.FullObjectTree Then
                    Dim attrs As GGenericCollection(Of GOrderItemAttribute) = Nothing
                    ' A failed attribute query throws instead of returning a partial tree; a
                    ' successful call that leaves the collection as Nothing simply means no
                    ' attributes.
                    If Not GGlobal.MAttribute.GetAllOrderItemAttributes(dbItem, mdb, attrs) Then Throw New DatabaseException(GGlobal.Error)

                    If attrs IsNot Nothing Then
                        For Each original As GOrderItemAttribute In attrs
                            ' Attributes that GetAttributeTree returns as Nothing are dropped
                            ' rather than added.
                            Dim attr = AbstractAttribute.GetAttributeTree(original.Type, original.AKey.Value, original.StringValue.Value, original.ImageValue)
                            If attr IsNot Nothing Then .Attributes.Add(attr)
                        Next
                    End If
                End If
            End With

            ' OrderItemType
            If result.GetType() Is GetType(OrderItem) Then
                Dim merchandiseItem = DirectCast(result, OrderItem)
                merchandiseItem.CanceledQuantity = dbItem.CanceledQuantity
                merchandiseItem.ReservationNumber = dbItem.ReservationNumber.Value
                merchandiseItem.ErrorCode = dbItem.ErrorCode
                merchandiseItem.ErrorMessage = dbItem.ErrorMessage.Value
            End If

            If result.GetType() Is GetType(TicketOrderItem) Then
                Dim ticket = DirectCast(result, TicketOrderItem)
                ticket.ValidFrom = dbItem.ValidityStartDate.Value
                ' ValidFromSpecified, not ValidFrom, tells callers whether the record holds a
                ' start date at all.
                ticket.ValidFromSpecified = Not dbItem.ValidityStartDate.DateIsNull()
                ticket.IsDepotTicket = dbItem.IsDepotTicket.Value

                ' Emptied even when depth is not FullObjectTree, so a shallow load never shows
                ' ticket entries.
                ticket.TicketItems.Clear()
                If depth = PersistenceDepthEnum.FullObjectTree Then
                    Dim items As List(Of GTicketItem) = Nothing
                    ' Ticket entries are found by the order's internal reference together with the
                    ' item id, and each is expanded at the same depth.
                    If Not GGlobal.MOrderItem.FindTicketItemsOfOrderItem(dbItem.Order_InternalRef.Value, dbItem.OrderItemID.Value, mdb, items) Then Throw New DatabaseException(GGlobal.Error)
                    If items IsNot Nothing Then
                        For Each ti As GTicketItem In items
                            ticket.TicketItems.Add(TicketItem.GetTicketItemTree(ti, depth, mdb))
                        Next
                    End If
                End If
            End If

            ' SubItems - only for parent
            If depth = PersistenceDepthEnum.FullObjectTree Then
                ' Only an item whose main id is "0" searches for children, so a child with a
                ' non-"0" main id is loaded without sub-items of its own.
                If dbItem.MainOrderItemID.Value = "0" Then
                    ' Load SubItems
                    Dim childs As List(Of GOrderItem) = Nothing
                    If Not GGlobal.MOrderItem.FindSubOrderItemsOfItem(dbItem, mdb, childs) Then Throw New DatabaseException(GGlobal.Error)
                    If childs IsNot Nothing Then
                        For Each child In childs
                            Dim subItem = GetOrderItemTree(child, depth, mdb)
                            If subItem IsNot Nothing Then result.OrderItems.Add(subItem)
                        Next
                    End If
                End If
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Merchandise item that also carries the reservation number, error result and canceled
    ''' quantity.
    ''' </summary>
    Public Class OrderItem
        Inherits AbstractOrderItem

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Copies the scalar fields and clones children and attributes one by one;
        ''' IntegrationStatus is not copied, so the copy has its default.
        ''' </summary>
        Public Overrides Function Clone() As AbstractOrderItem
            Dim result As New OrderItem With {
                .Id = Id,
                .ProductId = ProductId,
                .ContactId = ContactId,
                .ConsumerCategoryId = ConsumerCategoryId,
                .PriceCategoryId = PriceCategoryId,
                .Quantity = Quantity,
                .TicketPrice = TicketPrice,
                .CurrencyCode = CurrencyCode,
                .OrderType = OrderType,
                .OperationType = OperationType
            }
            result.OrderItems.AddRange(OrderItems.Select(Function(item) item.Clone()))
            result.Attributes.AddRange(Attributes.Select(Function(attr) attr.Clone()))

            result.ReservationNumber = ReservationNumber
            result.ErrorCode = ErrorCode
            result.ErrorMessage = ErrorMessage
            result.CanceledQuantity = CanceledQuantity

            Return result
        End Function
        Public Overrides Function CreateCancelationItem(errorCode As Integer, errorMessage As String) As AbstractOrderItem
            ' Starts from a full clone, then gives it a new GUID id, status ENone and operation
            ' ECancel, so it stands as a separate cancel record.
            Dim result = DirectCast(Clone(), OrderItem)
            result.Id = System.Guid.NewGuid.ToString()
            result.IntegrationStatus = EIntegrationStatus.ENone
            result.OperationType = EOperationType.ECancel

            ' The price is negated, e.g. 12.50 becomes -12.50, so a sale and its cancelation sum
            ' to zero, while Quantity keeps its positive value.
            result.TicketPrice = -TicketPrice
            ' With CanceledQuantity reset to 0, IsCanceled is False for any positive Quantity
            ' until the canceled quantity is set.
            result.CanceledQuantity = 0
            result.ErrorCode = errorCode
            result.ErrorMessage = errorMessage
            ' The cloned children are discarded and replaced by each child's own cancelation item,
            ' so the whole subtree gets new ids, negated prices and the same error data.
            result.OrderItems.Clear()
            result.OrderItems.AddRange(OrderItems.Select(Function(item) item.CreateCancelationItem(errorCode, errorMessage)))

            Return result
        End Function
        Public Shared Function UpdateCancelationData(partner As GPartner, orderItemId As String, quantity As Integer, mdb As GMDB, commit As Boolean) As Boolean
            ' Passes the item id, quantity and commit flag straight to SetCancelationData and
            ' returns its Boolean result unchanged.
            Return GGlobal.MOrderItem.SetCancelationData(partner, New GBString(orderItemId), quantity, mdb, commit)
        End Function

        ''' <summary>
        ''' Updating
        ''' </summary>
        Public Property ReservationNumber As String = ""

        ''' <summary>
        ''' Updating
        ''' </summary>
        Public Property ErrorCode As Integer = 0
        ''' <summary>
        ''' Updating
        ''' </summary>
        Public Property ErrorMessage As String = ""


        ''' <summary>
        ''' Updating
        ''' </summary>
        Public Property CanceledQuantity As Integer = 0

        ''' <summary>
        ''' Returns, if cancelation was successful. Works only for cancelation OrderItems
        ''' </summary>
        Public ReadOnly Property IsCanceled As Boolean
            Get
                ' True when the whole quantity is canceled, e.g. Quantity 3 and CanceledQuantity
                ' 3; a partial cancel of 2 gives False, and Quantity 0 with nothing canceled gives
                ' True.
                Return (CanceledQuantity = Quantity)
            End Get
        End Property

        ''' <summary>
        ''' Returns, if it was successfully completed
        ''' </summary>
        Public ReadOnly Property SuccessfulFlag As Boolean
            Get
                ' Any nonzero ErrorCode counts as failure; cancelation items carry whatever code
                ' was passed to CreateCancelationItem.
                Return (ErrorCode = 0)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Controlled ticket whose single tickets are the TicketItems entries; its own Quantity hides
    ''' the base property and reports the entry count.
    ''' </summary>
    Public Class TicketOrderItem
        Inherits AbstractOrderItem

        ''' <summary>
        ''' Copies the same scalar fields as OrderItem.Clone plus the ticket fields, cloning
        ''' children, attributes and ticket entries one by one; IntegrationStatus keeps its default.
        ''' </summary>
        Public Overrides Function Clone() As AbstractOrderItem
            Dim result As New TicketOrderItem With {
                .Id = Id,
                .ProductId = ProductId,
                .ContactId = ContactId,
                .ConsumerCategoryId = ConsumerCategoryId,
                .PriceCategoryId = PriceCategoryId,
                .TicketPrice = TicketPrice,
                .CurrencyCode = CurrencyCode,
                .OrderType = OrderType,
                .OperationType = OperationType
            }
            result.OrderItems.AddRange(OrderItems.Select(Function(item) item.Clone()))
            result.Attributes.AddRange(Attributes.Select(Function(attr) attr.Clone()))

            result.ValidFrom = ValidFrom
            result.ValidFromSpecified = ValidFromSpecified
            result.IsDepotTicket = IsDepotTicket
            result.TicketItems.AddRange(TicketItems.Select(Function(ticket) ticket.Clone()))
            ' The cast reaches the writable base Quantity hidden by the read-only count below, and
            ' MyBase.Quantity reads the stored value, so a stored 2 stays 2 even with three ticket
            ' entries.
            DirectCast(result, AbstractOrderItem).Quantity = MyBase.Quantity

            Return result
        End Function

        Public Overrides Function CreateCancelationItem(errorCode As Integer, errorMessage As String) As AbstractOrderItem
            Dim result = DirectCast(Clone(), TicketOrderItem)
            result.Id = System.Guid.NewGuid.ToString()
            result.IntegrationStatus = EIntegrationStatus.ENone
            result.OperationType = EOperationType.ECancel

            result.TicketPrice = -TicketPrice
            ' Works on the clone's ticket entries: each gets a new id, is marked not canceled and
            ' carries the error code and message passed in.
            For Each cancelTicket In result.TicketItems
                cancelTicket.Id = System.Guid.NewGuid.ToString()
                cancelTicket.IsCanceled = False
                cancelTicket.ErrorCode = errorCode
                cancelTicket.ErrorMessage = errorMessage
            Next
            result.OrderItems.Clear()
            result.OrderItems.AddRange(OrderItems.Select(Function(item) item.CreateCancelationItem(errorCode, errorMessage)))

            Return result
        End Function

        Public Property ValidFrom As Date
        Public Property ValidFromSpecified As Boolean
        Public Property IsDepotTicket As Boolean
        ''' <summary>
        ''' Cleared and refilled by GetOrderItemTree; only the content changes, never the list
        ''' reference.
        ''' </summary>
        Public ReadOnly Property TicketItems As New List(Of TicketItem)

        ''' <summary>
        ''' Through a TicketOrderItem reference this returns the number of ticket entries, while an
        ''' AbstractOrderItem reference reads the stored value, e.g. stored 2 with three entries
        ''' gives 3 here and 2 through the base.
        ''' </summary>
        Public ReadOnly Property Quantity As Integer
            Get
                Return TicketItems.Count
            End Get
        End Property
    End Class
End Namespace
