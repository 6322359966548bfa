' Holds one keyed attribute of an order line, with either a text value or an image byte array, and
' saves it through GGlobal.MAttribute.
Imports GBasic

Public Class GOrderItemAttribute

    ' Private members
    Private mvarOrder_InternalRef As New GBString
    Private mvarOrderItemID As New GBString
    ''' <summary>
    ''' Attribute key within the order item identified by Order_InternalRef and OrderItemID.
    ''' </summary>
    Private mvarAKey As New GBString

    Private mvarStringValue As New GBString
    ''' <summary>
    ''' Has no initializer, so ImageValue is Nothing until it is set; the constructor sets Type to
    ''' EString as the default.
    ''' </summary>
    Private mvarImageValue As Byte()

    Private mvarType As EAttributeType
    'Constructor
    Public Sub New()
        'set defauklt values
        Me.Type = EAttributeType.EString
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

    Public Property AKey() As GBString
        Get
            Return (mvarAKey)
        End Get
        Set(ByVal value As GBString)
            mvarAKey = value
        End Set
    End Property

    Public Property StringValue() As GBString
        Get
            Return (mvarStringValue)
        End Get
        Set(ByVal value As GBString)
            mvarStringValue = value
        End Set
    End Property

    Public Property ImageValue() As Byte()
        Get
            Return (mvarImageValue)
        End Get
        Set(ByVal value As Byte())
            mvarImageValue = value
        End Set
    End Property

    Public Property Type() As EAttributeType
        Get
            Return (mvarType)
        End Get
        Set(ByVal value As EAttributeType)
            mvarType = value
        End Set
    End Property

    ' Add a new order item attribute
    Public Function AddNew(mdb As GMDB, GCommit As Boolean) As Boolean
        Return GGlobal.MAttribute.AddNewOrderItemAttribute(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Same insert as the overload above, but on the shared GGlobal.MDB connection. Unlike
    ''' GOrderItem.AddNewTicketItem, nothing here copies the order key in, so the caller sets
    ''' Order_InternalRef and OrderItemID.
    ''' </summary>
    Public Function AddNew(GCommit As Boolean) As Boolean
        Return GGlobal.MAttribute.AddNewOrderItemAttribute(Me, GGlobal.MDB, GCommit)
    End Function

End Class
