' Links a partner to a contract customer and a ticket seller ID, and stores, deletes or looks up
' that link through GGlobal.MPartnerB2B. GCollectionGPartnerB2B is the typed collection that
' GPartner.GetB2Bs fills.
Imports GBasic

Public Class GPartnerB2B

    ' Private members
    Private mvarPartner_CompanyCode As New GBString
    Private mvarPartner_Code As New GBString
    Private mvarContractCustomer_CompanyCode As New GBString
    Private mvarContractCustomer_Code As New GBString

    Private mvarTicketSellerID As New GBString
    Private mvarPayOnCredit As New GBBoolean

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the values into this object's own wrappers instead of keeping the arguments, so later
    ''' changes to the partner or to the passed GBString objects do not reach this link.
    ''' </summary>
    Public Sub New(Partner As GPartner, ContractCust_Company As GBString, ContractCust_Code As GBString, TicketSellerID As GBString)
        mvarPartner_CompanyCode.Value = Partner.CompanyCode.Value
        mvarPartner_Code.Value = Partner.Code.Value
        mvarContractCustomer_CompanyCode.Value = ContractCust_Company.Value
        mvarContractCustomer_Code.Value = ContractCust_Code.Value
        mvarTicketSellerID.Value = TicketSellerID.Value
    End Sub

    ' Public properties
    Public Property Partner_CompanyCode() As GBString
        Get
            Return (mvarPartner_CompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarPartner_CompanyCode = value
        End Set
    End Property

    Public Property Partner_Code() As GBString
        Get
            Return (mvarPartner_Code)
        End Get
        Set(ByVal value As GBString)
            mvarPartner_Code = value
        End Set
    End Property

    Public Property ContracCustomer_CompanyCode() As GBString
        Get
            Return (mvarContractCustomer_CompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarContractCustomer_CompanyCode = value
        End Set
    End Property

    Public Property ContractCustomer_Code() As GBString
        Get
            Return (mvarContractCustomer_Code)
        End Get
        Set(ByVal value As GBString)
            mvarContractCustomer_Code = value
        End Set
    End Property

    Public Property TicketSellerID() As GBString
        Get
            Return (mvarTicketSellerID)
        End Get
        Set(ByVal value As GBString)
            mvarTicketSellerID = value
        End Set
    End Property


    ''' <summary>
    ''' Sends this object as it stands; nothing here fills or checks the partner and seller fields.
    ''' </summary>
    Public Function AddNew(GCommit As Boolean) As Boolean

        Return (GGlobal.MPartnerB2B.AddNew(Me, GCommit))
    End Function

    Public Function Delete(GCommit As Boolean) As Boolean
        Return (GGlobal.MPartnerB2B.Delete(Me, GCommit))
    End Function

    ''' <summary>
    ''' The lookup key is the partner's company code and code plus the ticket seller ID. This
    ''' overload uses GGlobal.MDB, and Me is passed as the lookup target.
    ''' </summary>
    Public Function Find(Partner_CompanyCode As GBString, Partner_Code As GBString, TicketSellerID As GBString) As Boolean
        Return Find(Partner_CompanyCode, Partner_Code, TicketSellerID, GGlobal.MDB)
    End Function

    Public Function Find(Partner_CompanyCode As GBString, Partner_Code As GBString, TicketSellerID As GBString, mdb As GMDB) As Boolean
        Return (GGlobal.MPartnerB2B.Find(mdb, Partner_CompanyCode, Partner_Code, TicketSellerID, Me))
    End Function

End Class


Public Class GCollectionGPartnerB2B
    Inherits GGenericCollection(Of GPartnerB2B)
    ''' <summary>
    ''' Empty constructor; all the collection behaviour comes from GGenericCollection.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
