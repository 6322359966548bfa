' Holds one attribute of a ticket item, identified by order reference, order item, ticket item and
' key, with a text value, a byte value and a type tag. AddNew saves it through GGlobal.MAttribute,
' either on a given database or on the shared GGlobal.MDB.
Option Explicit On
Option Strict On
Public Class GTicketItemAttribute
    ' --- States Term ---
    Private mvarOrder_InternalRef As New GBasic.GBString
    Public Property Order_InternalRef() As GBasic.GBString
        Get
            Return mvarOrder_InternalRef
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarOrder_InternalRef = Value
        End Set
    End Property
    Private mvarOrderItemID As New GBasic.GBString
    Public Property OrderItemID() As GBasic.GBString
        Get
            Return mvarOrderItemID
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarOrderItemID = Value
        End Set
    End Property
    Private mvarTicketItemID As New GBasic.GBString
    Public Property TicketItemID() As GBasic.GBString
        Get
            Return mvarTicketItemID
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarTicketItemID = Value
        End Set
    End Property
    Private mvarAKey As New GBasic.GBString
    Public Property AKey() As GBasic.GBString
        Get
            Return mvarAKey
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAKey = Value
        End Set
    End Property
    Private mvarStringValue As New GBasic.GBString
    Public Property StringValue() As GBasic.GBString
        Get
            Return mvarStringValue
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarStringValue = Value
        End Set
    End Property
    ''' <summary>
    ''' The array is Nothing until set. Its reference is stored and returned as is, so changing the
    ''' array's contents after assigning it changes this attribute.
    ''' </summary>
    Private mvarImageValue() As Byte
    Public Property ImageValue() As Byte()
        Get
            Return mvarImageValue
        End Get
        Set(ByVal Value() As Byte)
            mvarImageValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to EString, and nothing in this class checks that the tag agrees with which value
    ''' field is filled.
    ''' </summary>
    Private mvarType As GDeclaration.EAttributeType = GDeclaration.EAttributeType.EString
    Public Property Type() As GDeclaration.EAttributeType
        Get
            Return mvarType
        End Get
        Set(ByVal Value As GDeclaration.EAttributeType)
            mvarType = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets the caller choose the database, while the one-argument overload below uses GGlobal.MDB.
    ''' </summary>
    Public Function AddNew(ByVal mdb As GBasic.GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MAttribute.AddNewTicketItemAttribute(Me, mdb, GCommit)
    End Function
    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MAttribute.AddNewTicketItemAttribute(Me, GGlobal.MDB, GCommit)
    End Function

End Class
