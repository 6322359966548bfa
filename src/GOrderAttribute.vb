''' <summary>
''' Class allowing to create and manipulate attributes
''' </summary>
Public Class GOrderAttribute

    Private mvarOrder_InternalRef As New GBasic.GBString
    Private mvarAKey As New GBasic.GBString
    Private mvarStringValue As New GBasic.GBString
    ''' <summary>
    ''' Stays Nothing until set; it holds raw bytes kept apart from StringValue.
    ''' </summary>
    Private mvarImageValue As Byte()
    ''' <summary>
    ''' New attributes default to the string type, so one that only fills StringValue needs no Type
    ''' assignment.
    ''' </summary>
    Private mvarType As GDeclaration.EAttributeType = GDeclaration.EAttributeType.EString

    Public Property Order_InternalRef() As GBasic.GBString
        Get
            Return mvarOrder_InternalRef
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarOrder_InternalRef = value
        End Set
    End Property

    Public Property AKey() As GBasic.GBString
        Get
            Return mvarAKey
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarAKey = value
        End Set
    End Property

    Public Property StringValue() As GBasic.GBString
        Get
            Return mvarStringValue
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarStringValue = value
        End Set
    End Property

    Public Property ImageValue() As Byte()
        Get
            Return mvarImageValue
        End Get
        Set(ByVal value As Byte())
            mvarImageValue = value
        End Set
    End Property

    Public Property Type() As GDeclaration.EAttributeType
        Get
            Return mvarType
        End Get
        Set(ByVal value As GDeclaration.EAttributeType)
            mvarType = value
        End Set
    End Property


    ''' <summary>
    ''' Saving goes through GGlobal.MAttribute on the given connection, with GCommit passed through
    ''' unchanged.
    ''' </summary>
    Public Function AddNew(mdb As GBasic.GMDB, GCommit As Boolean) As Boolean
        AddNew = GGlobal.MAttribute.AddNewOrderAttribute(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Does the same as the overload above, on the shared connection GGlobal.MDB.
    ''' </summary>
    Public Function AddNew(GCommit As Boolean) As Boolean
        AddNew = GGlobal.MAttribute.AddNewOrderAttribute(Me, GGlobal.MDB, GCommit)
    End Function


End Class
