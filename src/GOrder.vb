' Holds one order as a set of GBString and GBDate wrappers plus a delivery mode, and forwards
' persistence to the MOrder, MAttribute and MOrderItem handlers. Both constructors create every
' wrapper, so no getter returns Nothing on a fresh order. The second constructor also copies the
' partner and contract keys from a GPartnerContract and sets the order and seller IDs. Most
' setters copy the incoming Value into the existing wrapper, while a few replace the wrapper and
' so share the caller's object. Order items are tied to the order by copying its InternalRef, so
' that value must be present before items are added.
Imports GBasic


Public Class GOrder
    '+---------------------------------------------------------------------------
    '| GOrder
    '+---------------------------------------------------------------------------
    '| Remarks           :
    '| Declaration date  : 20/07/2005 09:14:17
    '|
    '| Modifications:
    '|----------+-----+-----------------------------------------------------------
    '|   Date   | By  | Reason
    '|----------+-----+-----------------------------------------------------------
    '+---------------------------------------------------------------------------


    '   -Set des attributs -----------------------------------------------------
    Private mvarOrderID As GBString
    Private mvarPartner_CompanyCode As GBString
    Private mvarPartner_Code As GBString
    Private mvarContract_CompanyCode As GBString
    Private mvarContract_Code As GBString
    Private mvarContact_CompanyCode As GBString
    Private mvarContact_ContactID As GBString
    Private mvarTicketSellerID As GBString
    Private mvarTicketSellerName As GBString
    Private mvarPaymentTransactionCode As GBString
    Private mvarVoucherNumber As GBString
    Private mvarConfirmationNumber As GBString
    ''' <summary>
    ''' Starts as Undefined in both constructors.
    ''' </summary>
    Private mvarDeliveryMode As GDeclaration.EDeliveryMode
    Private mvarAccountingDate As GBDate
    Private mvarCanceledOrderId As GBString
    Private mvarOrderDate As GBDate
    '   -Non modifiables sans passage au niveau SQL
    Friend mvarInternalRef As GBString
    Friend mvarInsertDate As GBDate
    '   -End Set des attributs -------------------------------------------------

    Public Sub New()
        mvarOrderID = New GBString
        mvarPartner_CompanyCode = New GBString
        mvarPartner_Code = New GBString
        mvarContract_CompanyCode = New GBString
        mvarContract_Code = New GBString
        mvarContact_CompanyCode = New GBString
        mvarContact_ContactID = New GBString
        mvarTicketSellerID = New GBString
        mvarTicketSellerName = New GBString
        mvarPaymentTransactionCode = New GBString
        mvarVoucherNumber = New GBString
        mvarConfirmationNumber = New GBString
        mvarDeliveryMode = GDeclaration.EDeliveryMode.Undefined
        mvarAccountingDate = New GBDate
        mvarCanceledOrderId = New GBString
        mvarOrderDate = New GBDate
        mvarInternalRef = New GBString
        mvarInsertDate = New GBDate

        ' AccountingDate is nulled as a date and OrderDate as a date-time, so an order built here
        ' carries neither until they are set.
        mvarAccountingDate.SetDateNull()
        mvarOrderDate.SetDateTimeNull()
    End Sub

    ''' <summary>
    ''' Contact, seller name, payment, voucher, confirmation and cancellation fields are left as
    ''' empty wrappers.
    ''' </summary>
    Public Sub New(ByVal wpwc As GPartnerContract, ByVal OrderID As String, ByVal TicketSellerID As String)
        '   -Init des attributs ----------------------------------------------------
        mvarOrderID = New GBString
        mvarPartner_CompanyCode = New GBString
        mvarPartner_Code = New GBString
        mvarContract_CompanyCode = New GBString
        mvarContract_Code = New GBString
        mvarContact_CompanyCode = New GBString
        mvarContact_ContactID = New GBString
        mvarTicketSellerID = New GBString
        mvarTicketSellerName = New GBString
        mvarPaymentTransactionCode = New GBString
        mvarVoucherNumber = New GBString
        mvarConfirmationNumber = New GBString
        mvarDeliveryMode = GDeclaration.EDeliveryMode.Undefined
        mvarAccountingDate = New GBDate
        mvarCanceledOrderId = New GBString
        mvarOrderDate = New GBDate
        '   -Non modifiables sans passage au niveau SQL
        mvarInternalRef = New GBString
        mvarInsertDate = New GBDate

        ' Only AccountingDate is nulled here; OrderDate stays a freshly created GBDate.
        mvarAccountingDate.SetDateNull()

        ' Values are copied rather than the wrappers shared, so later edits to wpwc do not reach
        ' this order.
        Me.mvarPartner_CompanyCode.Value = wpwc.Partner_CompanyCode.Value
        Me.mvarPartner_Code.Value = wpwc.Partner_Code.Value
        Me.mvarContract_CompanyCode.Value = wpwc.Contract_CompanyCode.Value
        Me.mvarContract_Code.Value = wpwc.Contract_Code.Value
        Me.mvarTicketSellerID.Value = TicketSellerID
        Me.mvarOrderID.Value = OrderID
    End Sub

    '   -Set des Properties ----------------------------------------------------
    Public Property Partner_CompanyCode() As GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal value As GBString)
            ' Copies into the existing wrapper, so a reference taken earlier from the getter sees
            ' the new value and the argument itself is not kept; passing Nothing fails at
            ' value.Value.
            mvarPartner_CompanyCode.Value = value.Value
        End Set
    End Property

    Public Property Partner_Code() As GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal value As GBString)
            mvarPartner_Code.Value = value.Value
        End Set
    End Property

    Public Property OrderDate() As GBDate
        Get
            Return mvarOrderDate
        End Get
        Set(ByVal value As GBDate)
            ' Replaces the wrapper: afterwards the order and the caller hold the same GBDate, and
            ' a reference taken earlier from the getter no longer follows the order.
            mvarOrderDate = value
        End Set
    End Property

    Public Property Contract_CompanyCode() As GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal value As GBString)
            mvarContract_CompanyCode.Value = value.Value
        End Set
    End Property

    Public Property Contract_Code() As GBString
        Get
            Return mvarContract_Code
        End Get
        Set(ByVal value As GBString)
            mvarContract_Code.Value = value.Value
        End Set
    End Property

    Public ReadOnly Property InternalRef() As GBString
        Get
            Return mvarInternalRef
        End Get
    End Property

    Public Property Contact_ContactID() As GBString
        Get
            Return mvarContact_ContactID
        End Get
        Set(ByVal value As GBString)
            mvarContact_ContactID.Value = value.Value
        End Set
    End Property

    Public Property Contact_CompanyCode() As GBString
        Get
            Return mvarContact_CompanyCode
        End Get
        Set(ByVal value As GBString)
            mvarContact_CompanyCode.Value = value.Value
        End Set
    End Property

    Public Property TicketSellerID() As GBString
        Get
            Return mvarTicketSellerID
        End Get
        Set(ByVal value As GBString)
            mvarTicketSellerID.Value = value.Value
        End Set
    End Property

    Public Property TicketSellerName() As GBString
        Get
            Return mvarTicketSellerName
        End Get
        Set(ByVal value As GBString)
            mvarTicketSellerName.Value = value.Value
        End Set
    End Property

    Public Property PaymentTransactionCode() As GBString
        Get
            Return mvarPaymentTransactionCode
        End Get
        Set(ByVal value As GBString)
            ' Like OrderDate, the setters of PaymentTransactionCode, VoucherNumber,
            ' ConfirmationNumber, OrderID and CanceledOrderId replace the wrapper instead of
            ' copying its value, so assigning Nothing makes the getter return Nothing.
            mvarPaymentTransactionCode = value
        End Set
    End Property

    Public Property VoucherNumber() As GBString
        Get
            Return mvarVoucherNumber
        End Get
        Set(ByVal value As GBString)
            mvarVoucherNumber = value
        End Set
    End Property

    Public Property ConfirmationNumber() As GBString
        Get
            Return mvarConfirmationNumber
        End Get
        Set(ByVal value As GBString)
            mvarConfirmationNumber = value
        End Set
    End Property

    Public Property DeliveryMode() As GDeclaration.EDeliveryMode
        Get
            Return mvarDeliveryMode
        End Get
        Set(ByVal value As GDeclaration.EDeliveryMode)
            mvarDeliveryMode = value
        End Set
    End Property

    Public Property AccountingDate() As GBDate
        Get
            Return mvarAccountingDate
        End Get
        Set(ByVal value As GBDate)
            ' Copies the value, so AccountingDate keeps the same GBDate instance it was given by
            ' the constructor.
            mvarAccountingDate.Value = value.Value
        End Set
    End Property

    Public ReadOnly Property InsertDate() As GBDate
        Get
            Return mvarInsertDate
        End Get
    End Property

    Public Property OrderID() As GBString
        Get
            Return mvarOrderID
        End Get
        Set(ByVal value As GBString)
            mvarOrderID = value
        End Set
    End Property

    Public Property CanceledOrderId() As GBString
        Get
            Return mvarCanceledOrderId
        End Get
        Set(value As GBString)
            mvarCanceledOrderId = value
        End Set
    End Property

    '   -End Set des Properties ------------------------------------------------

    Public Function AddNew(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        ' Runs on the given connection; Update below takes no connection and goes through
        ' GGlobal.MOrder.
        AddNew = MOrder.AddNew(Me, mdb, GCommit)
    End Function

    Public Function Update(ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MOrder.Update(Me, GCommit)
    End Function

    Public Function GetAllAttributes(ByRef attributes As GGenericCollection(Of GOrderAttribute)) As Boolean
        ' Uses the shared GGlobal.MDB connection; the next overload takes an explicit one.
        GetAllAttributes = GGlobal.MAttribute.GetAllOrderAttributes(Me, GGlobal.MDB, attributes)
    End Function

    Public Function GetAllAttributes(mdb As GMDB, ByRef attributes As GGenericCollection(Of GOrderAttribute)) As Boolean
        GetAllAttributes = GGlobal.MAttribute.GetAllOrderAttributes(Me, mdb, attributes)
    End Function

    Public Function GetAllOrderItems(ByRef OrderItems As GCollectionGOrderItem) As Boolean
        ' The caller's collection is replaced before the lookup, so its earlier contents are lost
        ' even if the lookup fails; items are matched by this order's InternalRef.
        OrderItems = New GCollectionGOrderItem
        Return GGlobal.MOrderItem.GetAllOrderItemsFromOrder(Me.InternalRef, OrderItems)
    End Function

    Public Function Find(ByVal InternalRef As GBString) As Boolean
        ' Uses the shared GGlobal.MDB connection.
        Return Find(InternalRef, GGlobal.MDB)
    End Function

    Public Function Find(ByVal InternalRef As GBString, ByVal mdb As GMDB) As Boolean
        ' The lookup fills this instance itself and is keyed by the InternalRef argument, not by
        ' the value already held in this order.
        Find = MOrder.Find(InternalRef, mdb, Me)
    End Function

    Public Function AddNewOrderItem(ByRef oi As GOrderItem, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        ' The item gets a copy of the value, not the wrapper. The order must already hold its
        ' InternalRef, because an order whose InternalRef is still empty links the item to an
        ' empty reference.
        oi.Order_InternalRef.Value = Me.mvarInternalRef.Value
        Return MOrderItem.AddNewOrderItem(oi, mdb, GCommit)
    End Function

    Public Function AddNewOrderItem(ByRef oi As GOrderItem, ByVal GCommit As Boolean) As Boolean
        ' Does the same linking as the overload above, on the shared GGlobal.MDB connection.
        oi.Order_InternalRef.Value = Me.mvarInternalRef.Value
        Return MOrderItem.AddNewOrderItem(oi, GGlobal.MDB, GCommit)
    End Function

End Class
