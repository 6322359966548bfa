' Holds one order line in memory and hands it to the shared GGlobal modules for storage. Updates,
' attribute reads, and ticket item reads and inserts all pass this object to GGlobal.MOrderItem or
' GGlobal.MAttribute, using GGlobal.MDB unless a GMDB is supplied. Each property returns the
' wrapper object held in its field, so setting .Value on a returned GBString, GBDate, GBDouble or
' GBBoolean changes this item directly, while assigning the property swaps the wrapper. The order
' key, Order_InternalRef with OrderItemID, is what ties the item to its ticket items. Clone builds
' a copy with its own wrappers, and GCollectionGOrderItem is a typed collection of these items.
Imports GBasic

Public Class GOrderItem

    ' Public attributes
    Public Enum OrderItemTypeEnum As Integer
        ENone = 0
        EMerchandise = 1
        EPaperTicket = 2
        EControlledTicket = 3
    End Enum

    ' Private members
    Private mvarOrder_InternalRef As New GBString
    Private mvarOrderItemID As New GBString
    Private mvarContact_CompanyCode As New GBString
    Private mvarContact_ContactID As New GBString
    Private mvarProductID As New GBString
    Private mvarConsumerCategoryID As New GBString
    Private mvarPriceCategoryID As New GBString
    Private mvarMainOrderItemID As New GBString
    Private mvarValidityStartDate As New GBDate
    Private mvarTicketPrice As New GBDouble
    ''' <summary>
    ''' Quantity and CanceledQuantity are plain integers defaulting to 0, and nothing in this class
    ''' ties one to the other.
    ''' </summary>
    Private mvarQuantity As Integer
    Private mvarCurrencyCode As New GBString
    Private mvarIsDepotTicket As New GBBoolean
    Private mvarOperationType As EOperationType
    Private mvarCanceledQuantity As Integer
    Private mvarOrderType As EOrderType
    Private mvarIntegrationStatus As EIntegrationStatus
    Private mvarOrderItemType As OrderItemTypeEnum
    Private mvarReservationNumber As New GBString
    ''' <summary>
    ''' Zero means success: SuccessfulFlag reads this field, so a new item counts as successful
    ''' until a nonzero code is set.
    ''' </summary>
    Private mvarErrorCode As Integer = 0
    Private mvarErrorMessage As New GBString

    ' Constructor
    Public Sub New()
        ' The validity date is put in its null state at construction, and Clone later replaces it
        ' with the source item's date.
        Me.ValidityStartDate.SetDateTimeNull()
        Me.IntegrationStatus = EIntegrationStatus.ENone
    End Sub

    ' Public properties
    Public Property Order_InternalRef() As GBString
        Get
            Return (mvarOrder_InternalRef)
        End Get
        Set(ByVal value As GBString)
            mvarOrder_InternalRef = value
        End Set
    End Property

    Public Property OrderItemID() As GBString
        Get
            Return (mvarOrderItemID)
        End Get
        Set(ByVal value As GBString)
            mvarOrderItemID = value
        End Set
    End Property
    Public Property Contact_CompanyCode() As GBString
        Get
            Return (mvarContact_CompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarContact_CompanyCode = value
        End Set
    End Property
    Public Property Contact_ContactID() As GBString
        Get
            Return (mvarContact_ContactID)
        End Get
        Set(ByVal value As GBString)
            mvarContact_ContactID = value
        End Set
    End Property

    Public Property ProductID() As GBString
        Get
            Return (mvarProductID)
        End Get
        Set(ByVal value As GBString)
            mvarProductID = value
        End Set
    End Property

    Public Property ConsumerCategoryID() As GBString
        Get
            Return (mvarConsumerCategoryID)
        End Get
        Set(ByVal value As GBString)
            mvarConsumerCategoryID = value
        End Set
    End Property

    Public Property PriceCategoryID() As GBString
        Get
            Return (mvarPriceCategoryID)
        End Get
        Set(ByVal value As GBString)
            mvarPriceCategoryID = value
        End Set
    End Property

    Public Property MainOrderItemID() As GBString
        Get
            Return (mvarMainOrderItemID)
        End Get
        Set(ByVal value As GBString)
            mvarMainOrderItemID = value
        End Set
    End Property

    Public Property ValidityStartDate() As GBDate
        Get
            Return (mvarValidityStartDate)
        End Get
        Set(ByVal value As GBDate)
            mvarValidityStartDate = value
        End Set
    End Property
    Public Property TicketPrice() As GBDouble
        Get
            Return (mvarTicketPrice)
        End Get
        Set(ByVal value As GBDouble)
            mvarTicketPrice = value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return (mvarQuantity)
        End Get
        Set(ByVal value As Integer)
            mvarQuantity = value
        End Set
    End Property

    Public Property CurrencyCode() As GBString
        Get
            Return (mvarCurrencyCode)
        End Get
        Set(ByVal value As GBString)
            mvarCurrencyCode = value
        End Set
    End Property
    Public Property IsDepotTicket() As GBBoolean
        Get
            Return (mvarIsDepotTicket)
        End Get
        Set(ByVal value As GBBoolean)
            mvarIsDepotTicket = value
        End Set
    End Property

    Public Property OperationType() As EOperationType
        Get
            Return (mvarOperationType)
        End Get
        Set(ByVal value As EOperationType)
            mvarOperationType = value
        End Set
    End Property

    Public Property CanceledQuantity() As Integer
        Get
            Return (mvarCanceledQuantity)
        End Get
        Set(ByVal value As Integer)
            mvarCanceledQuantity = value
        End Set
    End Property

    Public Property OrderType() As EOrderType
        Get
            Return (mvarOrderType)
        End Get
        Set(ByVal value As EOrderType)
            mvarOrderType = value
        End Set
    End Property
    Public Property IntegrationStatus() As EIntegrationStatus
        Get
            Return (mvarIntegrationStatus)
        End Get
        Set(ByVal value As EIntegrationStatus)
            mvarIntegrationStatus = value
        End Set
    End Property

    Public Property OrderItemType() As OrderItemTypeEnum
        Get
            Return (mvarOrderItemType)
        End Get
        Set(ByVal value As OrderItemTypeEnum)
            mvarOrderItemType = value
        End Set
    End Property

    Public Property ReservationNumber() As GBString
        Get
            Return (mvarReservationNumber)
        End Get
        Set(ByVal value As GBString)
            mvarReservationNumber = value
        End Set
    End Property

    Public Property ErrorCode() As Integer
        Get
            Return (mvarErrorCode)
        End Get
        Set(ByVal value As Integer)
            mvarErrorCode = value
        End Set
    End Property

    Public Property ErrorMessage() As GBString
        Get
            Return (mvarErrorMessage)
        End Get
        Set(ByVal value As GBString)
            mvarErrorMessage = value
        End Set
    End Property

    Public ReadOnly Property SuccessfulFlag() As Boolean
        Get
            ' Derived only from ErrorCode; ErrorMessage plays no part, so an item with a message
            ' but code 0 still reads as successful.
            Return ErrorCode = 0
        End Get
    End Property

    ''' <summary>
    ''' Always uses the shared GGlobal.MDB connection, and GCommit is forwarded unchanged to the
    ''' module.
    ''' </summary>
    Public Function UpdateIntegrationStatus(GCommit As Boolean) As Boolean
        Return (GGlobal.MOrderItem.UpdateOrderItemIntegrationStatus(Me, GGlobal.MDB, GCommit))
    End Function

    ''' <summary>
    ''' The two Update overloads differ only in the connection: this one uses GGlobal.MDB, and the
    ''' next takes a caller's GMDB.
    ''' </summary>
    Public Function Update(GCommit As Boolean) As Boolean
        Return GGlobal.MOrderItem.UpdateOrderItem(Me, GGlobal.MDB, GCommit)
    End Function

    Public Function Update(mdb As GMDB, GCommit As Boolean) As Boolean
        Return GGlobal.MOrderItem.UpdateOrderItem(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' attributes is ByRef, so the module may replace the caller's collection; the Boolean from the
    ''' module is returned unchanged.
    ''' </summary>
    Public Function GetAllAttributes(ByRef attributes As GGenericCollection(Of GOrderItemAttribute)) As Boolean
        Return GGlobal.MAttribute.GetAllOrderItemAttributes(Me, GGlobal.MDB, attributes)
    End Function

    Public Function GetAllAttributes(mdb As GMDB, ByRef attributes As GGenericCollection(Of GOrderItemAttribute)) As Boolean
        Return GGlobal.MAttribute.GetAllOrderItemAttributes(Me, mdb, attributes)
    End Function

    ''' <summary>
    ''' Looks up ticket items by the order key held in this item's own fields, so Order_InternalRef
    ''' and OrderItemID need to be filled before the call.
    ''' </summary>
    Public Function GetAllTicketItems(mdb As GMDB, ByRef TicketItems As GGenericCollection(Of GTicketItem)) As Boolean
        Return GGlobal.MOrderItem.GetTicketItemsFromOrderItem(mvarOrder_InternalRef, mvarOrderItemID, mdb, TicketItems)
    End Function

    Public Function GetAllTicketItems(ByRef TicketItems As GGenericCollection(Of GTicketItem)) As Boolean
        Return GGlobal.MOrderItem.GetTicketItemsFromOrderItem(mvarOrder_InternalRef, mvarOrderItemID, GGlobal.MDB, TicketItems)
    End Function

    Public Function AddNewTicketItem(ticketItem As GTicketItem, GCommit As Boolean) As Boolean
        ' Shorthand that routes through the overload below with GGlobal.MDB, so the key copying
        ' happens in one place.
        Return AddNewTicketItem(ticketItem, GGlobal.MDB, GCommit)
    End Function
    ''' <summary>
    ''' Copies this item's key values into the ticket item's existing wrappers before the insert, so
    ''' the caller's ticketItem is changed even if the insert then fails. Values are copied rather
    ''' than wrappers, so the two objects stay independent.
    ''' </summary>
    Public Function AddNewTicketItem(ticketItem As GTicketItem, mdb As GMDB, GCommit As Boolean) As Boolean
        'Filling parents fields
        With ticketItem
            .Order_InternalRef.Value = Me.Order_InternalRef.Value
            .OrderItemID.Value = Me.OrderItemID.Value
        End With
        Return GGlobal.MOrderItem.AddNewTicketItem(ticketItem, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Each wrapper of the new item was created by its own field initializer, so copying .Value
    ''' rather than the wrapper gives a copy that shares no wrapper objects with this one. Enums and
    ''' integers are plain values.
    ''' </summary>
    Public Function Clone() As GOrderItem
        Dim copy As New GOrderItem
        With copy
            .Order_InternalRef.Value = Me.mvarOrder_InternalRef.Value
            .OrderItemID.Value = mvarOrderItemID.Value
            .Contact_CompanyCode.Value = mvarContact_CompanyCode.Value
            .Contact_ContactID.Value = mvarContact_ContactID.Value
            .ProductID.Value = mvarProductID.Value
            .ConsumerCategoryID.Value = mvarConsumerCategoryID.Value
            .PriceCategoryID.Value = mvarPriceCategoryID.Value
            .MainOrderItemID.Value = mvarMainOrderItemID.Value
            ' Replaces the null date that the copy's constructor set.
            .ValidityStartDate.Value = mvarValidityStartDate.Value
            .TicketPrice.Value = mvarTicketPrice.Value
            .Quantity = mvarQuantity
            .CurrencyCode.Value = mvarCurrencyCode.Value
            .IsDepotTicket.Value = mvarIsDepotTicket.Value
            .OperationType = mvarOperationType
            .CanceledQuantity = mvarCanceledQuantity
            .OrderType = mvarOrderType
            .IntegrationStatus = mvarIntegrationStatus
            .OrderItemType = mvarOrderItemType
            .ReservationNumber.Value = mvarReservationNumber.Value
            .ErrorCode = mvarErrorCode
            .ErrorMessage.Value = mvarErrorMessage.Value
        End With
        Return copy
    End Function

End Class

''' <summary>
''' Typed collection of order items with no members of its own.
''' </summary>
Public Class GCollectionGOrderItem
    Inherits GGenericCollection(Of GOrderItem)

End Class
