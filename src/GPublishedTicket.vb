''' <summary>
''' Holds two persisted records: a published ticket, which carries partner, contract, product,
''' ticket and price group codes, and its key/value properties, which point back to it through its
''' company code and internal reference. Each class keeps only state and hands storage to a shared
''' GGlobal manager object, passing itself so that AddNew saves it and Find fills it in place. A new
''' published ticket gets a fresh GUID as its internal reference and a null insert date.
''' GetProperties asks the property manager for the properties linked to that ticket, and the two
''' collection classes are typed collections of these records.
''' </summary>
Public Class GPublishedProperty
    ''' <summary>
    ''' Every field starts as its own new GBString, so the getters do not return Nothing unless a
    ''' setter is given Nothing. The setters store the passed object itself, so a caller that keeps
    ''' it and changes it later changes this record too.
    ''' </summary>
    Private mvarPublishedTicket_CompanyCode As New GBasic.GBString
    Private mvarPublishedTicket_InternalRef As New GBasic.GBString
    Private mvarPKey As New GBasic.GBString
    Private mvarPValue As New GBasic.GBString

    Public Property PublishedTicket_CompanyCode() As GBasic.GBString
        Get
            Return mvarPublishedTicket_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPublishedTicket_CompanyCode = value
        End Set
    End Property

    Public Property PublishedTicket_InternalRef() As GBasic.GBString
        Get
            Return mvarPublishedTicket_InternalRef
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPublishedTicket_InternalRef = value
        End Set
    End Property

    Public Property PKey() As GBasic.GBString
        Get
            Return mvarPKey
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPKey = value
        End Set
    End Property

    Public Property PValue() As GBasic.GBString
        Get
            Return mvarPValue
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPValue = value
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever the property manager reports for storing this instance, and GCommit is
    ''' passed through unchanged.
    ''' </summary>
    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MPublishedProperty.AddNew(Me, GCommit)
    End Function

    ''' <summary>
    ''' The three arguments form the lookup key, and this instance's own fields are not read. The
    ''' instance is passed as the target the manager fills.
    ''' </summary>
    Public Function Find(ByVal PublishedTicket_CompanyCode As GBasic.GBString, ByVal PublishedTicket_InternalRef As GBasic.GBString, ByVal Key As GBasic.GBString) As Boolean
        Return GGlobal.MPublishedProperty.Find(PublishedTicket_CompanyCode, PublishedTicket_InternalRef, Key, Me)
    End Function
End Class
Public Class GCollectionGPublishedProperty
    Inherits GBasic.GGenericCollection(Of GPublishedProperty)
End Class
''' <summary>
''' Only InternalRef and InsertDate are given values by the constructor, and every other code field
''' starts empty.
''' </summary>
Public Class GPublishedTicket
    Private mvarCompanyCode As New GBasic.GBString
    Private mvarInternalRef As New GBasic.GBString
    Private mvarPartner_CompanyCode As New GBasic.GBString
    Private mvarPartner_Code As New GBasic.GBString
    Private mvarContract_CompanyCode As New GBasic.GBString
    Private mvarContract_Code As New GBasic.GBString
    Private mvarProductID As New GBasic.GBString
    Private mvarConsumerCategoryID As New GBasic.GBString
    Private mvarPriceCategoryID As New GBasic.GBString
    Private mvarProductCategoryID As New GBasic.GBString
    Private mvarValidityCategoryID As New GBasic.GBString
    Private mvarTicketCompanyCode As New GBasic.GBString
    Private mvarTicketCode As New GBasic.GBString
    Private mvarTicketMinUnit As Short
    Private mvarTicketUsage As Short
    Private mvarPriceGroupCompanyCode As New GBasic.GBString
    Private mvarPriceGroupCode As New GBasic.GBString
    Private mvarIsControlled As New GBasic.GBBoolean
    ''' <summary>
    ''' This field is Friend rather than Private, so code in the same assembly can set the date
    ''' while outside callers only get the read-only InsertDate.
    ''' </summary>
    Friend mvarInsertDate As New GBasic.GBDate

    Public Sub New()
        ' Each new ticket gets a distinct GUID string as InternalRef before it is saved, which is
        ' the value a property's PublishedTicket_InternalRef refers to.
        mvarInternalRef.Value = System.Guid.NewGuid.ToString
        ' Marks the date as null until other code in the assembly sets it, so an unset date can be
        ' told apart from a real one.
        mvarInsertDate.SetDateTimeNull()
    End Sub

    Public Property CompanyCode() As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarCompanyCode = value
        End Set
    End Property

    Public Property InternalRef() As GBasic.GBString
        Get
            Return mvarInternalRef
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarInternalRef = value
        End Set
    End Property

    Public Property Partner_CompanyCode() As GBasic.GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPartner_CompanyCode = value
        End Set
    End Property

    Public Property Partner_Code() As GBasic.GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPartner_Code = value
        End Set
    End Property

    Public Property Contract_CompanyCode() As GBasic.GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContract_CompanyCode = value
        End Set
    End Property

    Public Property Contract_Code() As GBasic.GBString
        Get
            Return mvarContract_Code
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContract_Code = value
        End Set
    End Property

    Public Property ProductID() As GBasic.GBString
        Get
            Return mvarProductID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarProductID = value
        End Set
    End Property

    Public Property ConsumerCategoryID() As GBasic.GBString
        Get
            Return mvarConsumerCategoryID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarConsumerCategoryID = value
        End Set
    End Property

    Public Property PriceCategoryID() As GBasic.GBString
        Get
            Return mvarPriceCategoryID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPriceCategoryID = value
        End Set
    End Property

    Public Property ProductCategoryID() As GBasic.GBString
        Get
            Return mvarProductCategoryID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarProductCategoryID = value
        End Set
    End Property

    Public Property ValidityCategoryID() As GBasic.GBString
        Get
            Return mvarValidityCategoryID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarValidityCategoryID = value
        End Set
    End Property

    Public Property TicketCompanyCode() As GBasic.GBString
        Get
            Return mvarTicketCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarTicketCompanyCode = value
        End Set
    End Property

    Public Property TicketCode() As GBasic.GBString
        Get
            Return mvarTicketCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarTicketCode = value
        End Set
    End Property

    Public Property TicketMinUnit() As Short
        Get
            Return mvarTicketMinUnit
        End Get
        Set(ByVal value As Short)
            mvarTicketMinUnit = value
        End Set
    End Property

    Public Property TicketUsage() As Short
        Get
            Return mvarTicketUsage
        End Get
        Set(ByVal value As Short)
            mvarTicketUsage = value
        End Set
    End Property

    Public Property PriceGroupCompanyCode() As GBasic.GBString
        Get
            Return mvarPriceGroupCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPriceGroupCompanyCode = value
        End Set
    End Property

    Public Property PriceGroupCode() As GBasic.GBString
        Get
            Return mvarPriceGroupCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPriceGroupCode = value
        End Set
    End Property

    Public Property IsControlled() As GBasic.GBBoolean
        Get
            Return mvarIsControlled
        End Get
        Set(ByVal value As GBasic.GBBoolean)
            mvarIsControlled = value
        End Set
    End Property

    ''' <summary>
    ''' No setter is exposed, so the date can change only through the Friend field.
    ''' </summary>
    Public ReadOnly Property InsertDate() As GBasic.GBDate
        Get
            Return mvarInsertDate
        End Get
    End Property

    ''' <summary>
    ''' Saves through the shared ticket manager and returns its result.
    ''' </summary>
    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MPublishedTicket.AddNew(Me, GCommit)
    End Function

    ''' <summary>
    ''' Looks up by ten values, and InternalRef is not among them, so the match goes by company,
    ''' partner, contract, ticket, usage and price group codes. This instance is handed to the
    ''' manager to fill.
    ''' </summary>
    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal Partner_CompanyCode As GBasic.GBString, ByVal Partner_Code As GBasic.GBString, ByVal contract_CompanyCode As GBasic.GBString, ByVal contract_Code As GBasic.GBString, ByVal Ticket_CompanyCode As GBasic.GBString, ByVal Ticket_Code As GBasic.GBString, ByVal TicketUsage As Short, ByVal PriceGroupCompanyCode As GBasic.GBString, ByVal PriceGroupCode As GBasic.GBString) As Boolean
        Return GGlobal.MPublishedTicket.Find(CompanyCode, Partner_CompanyCode, Partner_Code, contract_CompanyCode, contract_Code, Ticket_CompanyCode, Ticket_Code, TicketUsage, PriceGroupCompanyCode, PriceGroupCode, Me)
    End Function

    ''' <summary>
    ''' Builds an empty collection and lets the property manager fill it with this ticket's
    ''' properties from the given database. When the manager reports failure, the method returns
    ''' Nothing instead of the collection, so callers must check for Nothing.
    ''' </summary>
    Public Function GetProperties(ByVal mdb As GBasic.GMDB) As GCollectionGPublishedProperty
        Dim coll As New GCollectionGPublishedProperty
        If GGlobal.MPublishedProperty.GetAllByTicket(Me, mdb, coll) Then
            Return coll
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as the overload above, but always reads from the shared GGlobal.MDB.
    ''' </summary>
    Public Function GetProperties() As GCollectionGPublishedProperty
        Dim coll As New GCollectionGPublishedProperty
        If GGlobal.MPublishedProperty.GetAllByTicket(Me, GGlobal.MDB, coll) Then
            Return coll
        Else
            Return Nothing
        End If
    End Function

End Class
Public Class GCollectionGPublishedTicket
    Inherits GBasic.GGenericCollection(Of GPublishedTicket)
End Class
