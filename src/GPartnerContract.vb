' Links a partner to a contract under a four-part key (partner company code and code, contract
' company code and code), together with client credentials and publication settings. A companion
' lock record shares that key and flags a running publication. Both classes store through
' GGlobal.MPartnerContract. The link also reaches published tickets, orders, the ticket catalogue
' and the contractor through their own managers, scoped by its four key parts. Inserting first
' checks that no other link uses the same credentials or client ID, and that check relies on
' Equals, which compares only the key. DeleteCascade removes dependent tickets, the catalogue and
' the contractor before the link itself, optionally inside one transaction on GGlobal.MDB.
Imports GBasic
Public Class GPartnerContract
    Private mvarPartner_CompanyCode As New GBString
    Private mvarPartner_Code As New GBString
    Private mvarContract_CompanyCode As New GBString
    Private mvarContract_Code As New GBString
    Private mvarClientID As New GBString
    Private mvarLogin As New GBString
    Private mvarPassword As New GBString
    Private mvarLastPublishDate As New GBDate
    ''' <summary>
    ''' Not assigned by the parameterless constructor, so it holds the enum's default there; the
    ''' five-argument constructor sets ENone explicitly.
    ''' </summary>
    Private mvarLastPublishState As GDeclaration.ELastPublishState
    Private mvarPublishType As GDeclaration.EPublishType
    Private mvarDepotAllowed As New GBBoolean
    ''' <summary>
    ''' Plain Integer, so it starts at 0 in both constructors.
    ''' </summary>
    Private mvarFavouriteDomain As Integer

    ''' <summary>
    ''' Empty instance for Find to fill, as Mandatory does. PublishType is EDTA, LastPublishDate is
    ''' null, and DepotAllowed stays a fresh GBBoolean, whereas the five-argument constructor sets
    ''' it True.
    ''' </summary>
    Sub New()
        mvarLastPublishDate.SetDateTimeNull()
        mvarPublishType = GDeclaration.EPublishType.EDTA
    End Sub
    ''' <summary>
    ''' Copies each .Value into this object's own wrappers, so later changes to the partner,
    ''' contract or credential objects do not reach this link. Any Nothing argument fails at its
    ''' .Value access.
    ''' </summary>
    Sub New(ByVal Partner As GPartner, ByVal Contract As GContract, ByVal ClientID As GBString, ByVal Login As GBString, ByVal Password As GBString)
        mvarPartner_CompanyCode.Value = Partner.CompanyCode.Value
        mvarPartner_Code.Value = Partner.Code.Value
        mvarContract_CompanyCode.Value = Contract.CompanyCode.Value
        mvarContract_Code.Value = Contract.Code.Value
        mvarClientID.Value = ClientID.Value
        mvarLogin.Value = Login.Value
        mvarPassword.Value = Password.Value
        mvarLastPublishDate.SetDateTimeNull()
        mvarLastPublishState = GDeclaration.ELastPublishState.ENone
        mvarPublishType = GDeclaration.EPublishType.EDTA
        mvarDepotAllowed.Value = True
    End Sub

    Public Property Partner_CompanyCode() As GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarPartner_CompanyCode = Value
        End Set
    End Property
    Public Property Partner_Code() As GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal Value As GBString)
            mvarPartner_Code = Value
        End Set
    End Property
    Public Property Contract_CompanyCode() As GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarContract_CompanyCode = Value
        End Set
    End Property
    Public Property Contract_Code() As GBString
        Get
            Return mvarContract_Code
        End Get
        Set(ByVal Value As GBString)
            mvarContract_Code = Value
        End Set
    End Property
    Public Property ClientID() As GBString
        Get
            Return mvarClientID
        End Get
        Set(ByVal Value As GBString)
            mvarClientID = Value
        End Set
    End Property
    Public Property Login() As GBString
        Get
            Return mvarLogin
        End Get
        Set(ByVal Value As GBString)
            mvarLogin = Value
        End Set
    End Property
    Public Property Password() As GBString
        Get
            Return mvarPassword
        End Get
        Set(ByVal Value As GBString)
            mvarPassword = Value
        End Set
    End Property
    Public Property LastPublishDate() As GBDate
        Get
            Return mvarLastPublishDate
        End Get
        Set(ByVal Value As GBDate)
            mvarLastPublishDate = Value
        End Set
    End Property
    Public Property LastPublishState() As GDeclaration.ELastPublishState
        Get
            Return mvarLastPublishState
        End Get
        Set(ByVal Value As GDeclaration.ELastPublishState)
            mvarLastPublishState = Value
        End Set
    End Property
    Public Property PublishType() As GDeclaration.EPublishType
        Get
            Return mvarPublishType
        End Get
        Set(ByVal Value As GDeclaration.EPublishType)
            mvarPublishType = Value
        End Set
    End Property
    Public Property DepotAllowed() As GBBoolean
        Get
            Return mvarDepotAllowed
        End Get
        Set(ByVal Value As GBBoolean)
            mvarDepotAllowed = Value
        End Set
    End Property

    Public Property FavouriteDomain() As Integer
        Get
            Return mvarFavouriteDomain
        End Get
        Set(ByVal Value As Integer)
            mvarFavouriteDomain = Value
        End Set
    End Property

#Region " add, update, find and delete "
    ''' <summary>
    ''' Runs the duplicate check before any write. When it fails, Mandatory has already put the
    ''' message into GGlobal.Error, and False is returned without calling the manager.
    ''' </summary>
    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        If Mandatory() Then
            AddNew = GGlobal.MPartnerContract.AddNew(Me, GCommit)
        Else
            Return False
        End If
    End Function
    Public Function Delete(ByVal GCommit As Boolean) As Boolean
        Delete = GGlobal.MPartnerContract.Delete(Me, GCommit)
    End Function
    Public Function Update(ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MPartnerContract.Update(Me, GCommit)
    End Function
    ''' <summary>
    ''' The arguments are the key to look up, not this object's current values; on success this
    ''' instance is filled from the stored row.
    ''' </summary>
    Public Function Find(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString) As Boolean
        Find = GGlobal.MPartnerContract.Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, Me)
    End Function
    ''' <summary>
    ''' Credential lookup without a connection argument; Mandatory uses this overload to detect
    ''' duplicate credentials.
    ''' </summary>
    Public Function Find(ClientID As GBString, Login As GBString, Password As GBString) As Boolean
        Return GGlobal.MPartnerContract.Find(ClientID, Login, Password, Me)
    End Function
    Public Function Find(ClientID As GBString, Login As GBString, Password As GBString, mdb As GMDB) As Boolean
        Return GGlobal.MPartnerContract.Find(ClientID, Login, Password, mdb, Me)
    End Function
#End Region

    ''' <summary>
    ''' Finds one published ticket by product, consumer category and price category, restricted to
    ''' this link's four key values.
    ''' </summary>
    Public Function GetPublishedTicket(ByVal ProductID As GBString, ByVal ConsumerCategoryID As GBString, ByVal PriceCategoryID As GBString, ByVal mdb As GBasic.GMDB, ByRef Ticket As GPublishedTicket) As Boolean
        GetPublishedTicket = GGlobal.MPublishedTicket.FindPublishedTicketByTicket _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, _
        ProductID, ConsumerCategoryID, PriceCategoryID, mdb, Ticket)
    End Function
    Public Function GetAllPublishedTicket(ByRef PublishedTickets As GCollectionGPublishedTicket) As Boolean
        GetAllPublishedTicket = GGlobal.MPublishedTicket.FindAllPublishedTicketByPC _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, PublishedTickets)
    End Function
    ''' <summary>
    ''' Order IDs are looked up within this link only, so the same OrderID under another partner or
    ''' contract is not returned.
    ''' </summary>
    Public Function GetOrder(ByVal OrderID As GBString, mdb As GBasic.GMDB, ByRef Order As GOrder) As Boolean
        GetOrder = GGlobal.MOrder.Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, OrderID, mdb, Order)
    End Function
    Public Function GetOrder(ByVal OrderID As GBString, ByRef Order As GOrder) As Boolean
        GetOrder = GGlobal.MOrder.Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, OrderID, GGlobal.MDB, Order)
    End Function
    Public Function GetPublishedTicket(ByVal ProductID As GBString, ByVal ConsumerCategoryID As GBString, ByVal PriceCategoryID As GBString, ByRef Ticket As GPublishedTicket) As Boolean
        GetPublishedTicket = GGlobal.MPublishedTicket.FindPublishedTicketByTicket _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, _
        ProductID, ConsumerCategoryID, PriceCategoryID, GGlobal.MDB, Ticket)
    End Function
    ''' <summary>
    ''' GCommit is passed through. DeleteCascade calls this with False so the deletion joins its
    ''' transaction.
    ''' </summary>
    Public Function DeleteAllPublishedTickets(ByVal GCommit As Boolean) As Boolean
        DeleteAllPublishedTickets = GGlobal.MPublishedTicket.DeleteAllByWPWC _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GCommit)
    End Function
    ''' <summary>
    ''' Fetches only the catalogue on the given connection; the two-output overload below also
    ''' fetches the contractor.
    ''' </summary>
    Public Function GetTicketCatalogue(ByVal mdb As GMDB, ByRef TicketCatalogue As GTicketCatalogue) As Boolean
        Return GGlobal.MTicketCatalogue.Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, mdb, TicketCatalogue)
    End Function
    Public Function GetContractor(ByVal mdb As GMDB, ByRef contractor As GContractor) As Boolean
        Return GGlobal.MContractor.Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, mdb, contractor)
    End Function

    ''' <summary>
    ''' Contractor is looked up only when the catalogue was found. If the catalogue is missing,
    ''' Contractor is left untouched and False is returned. If the catalogue is found but the
    ''' contractor is not, the result is also False, even though TicketCatalogue was already filled.
    ''' </summary>
    Public Function GetTicketCatalogue(ByRef TicketCatalogue As GTicketCatalogue, ByRef Contractor As GContractor) As Boolean
        GetTicketCatalogue = GGlobal.MTicketCatalogue.Find _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, TicketCatalogue)
        If GetTicketCatalogue Then
            GetTicketCatalogue = GGlobal.MContractor.Find _
            (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, Contractor)
        End If
    End Function
    ''' <summary>
    ''' The contractor delete runs only after the catalogue delete reports success. A False result
    ''' can therefore come from either step, and each step gets the caller's GCommit.
    ''' </summary>
    Public Function DeleteTicketCatalogue(ByVal GCommit As Boolean) As Boolean
        DeleteTicketCatalogue = GGlobal.MTicketCatalogue.Delete _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GCommit)

        If DeleteTicketCatalogue Then
            DeleteTicketCatalogue = GGlobal.MContractor.Delete _
            (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GCommit)
        End If
    End Function
    ''' <summary>
    ''' With GCommit True, a transaction is opened on GGlobal.MDB, and each step receives False so
    ''' it works inside that transaction. EndTransaction then gets the final flag. The steps
    ''' short-circuit. For example, if DeleteTicketCatalogue returns False, the link row is never
    ''' deleted and EndTransaction(False) is called. If BeginTransaction itself returns False, no
    ''' delete runs, but EndTransaction(False) is still called. Dependents go first, and the link
    ''' row goes last.
    ''' </summary>
    Public Function DeleteCascade(ByVal GCommit As Boolean) As Boolean
        DeleteCascade = True
        If GCommit Then DeleteCascade = GGlobal.MDB.BeginTransaction
        If DeleteCascade Then DeleteCascade = DeleteAllPublishedTickets(False)
        If DeleteCascade Then DeleteCascade = DeleteTicketCatalogue(False)
        If DeleteCascade Then DeleteCascade = GGlobal.MPartnerContract.Delete(Me, False)
        If GCommit Then GGlobal.MDB.EndTransaction(DeleteCascade)
    End Function

#Region "private"
    ''' <summary>
    ''' Two checks, in order. First comes a lookup by ClientID, Login and Password across all links;
    ''' only if that finds nothing does a lookup by partner company code and ClientID follow. A
    ''' found row is a conflict only when Equals shows a different four-part key, so saving a link
    ''' whose own row matches passes. Example: a stored row with the same key and same credentials
    ''' makes Equals True, so no message is set and True is returned.
    ''' </summary>
    Private Function Mandatory() As Boolean
        Dim search As New GPartnerContract
        If GGlobal.MPartnerContract.Find(mvarClientID, mvarLogin, mvarPassword, search) Then
            If Me.Equals(search) = False Then
                GGlobal.Error.InitWithString("A catalogue already exists with these credentials")
                Return False
            End If
        ElseIf GGlobal.MPartnerContract.Find(Partner_CompanyCode, mvarClientID, search) Then
            If Me.Equals(search) = False Then
                GGlobal.Error.InitWithString("A catalogue already exists with this ClientId")
                Return False
            End If
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Compares only the four key parts. Credentials, dates and settings are ignored, so two
    ''' objects with the same key but different passwords are equal. Nothing or any other type
    ''' returns False. And, not AndAlso, is used, so all four comparisons are always evaluated.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf (obj) Is GPartnerContract Then
            Dim other As GPartnerContract = obj
            Return Partner_CompanyCode.Value = other.Partner_CompanyCode.Value _
                And Partner_Code.Value = other.Partner_Code.Value _
                And Contract_CompanyCode.Value = other.Contract_CompanyCode.Value _
                And Contract_Code.Value = other.Contract_Code.Value
        End If
        Return False
    End Function
End Class
Public Class GCollectionGPartnerContract : Inherits GGenericCollection(Of GPartnerContract)
End Class
''' <summary>
''' A per-link flag record with the same four-part key as GPartnerContract. Lock and UnLock write
''' through UpdateLock using whatever key this object currently holds, so the four key fields must
''' already identify the link when they are called.
''' </summary>
Public Class GpartnerContractLock
    Private mvarPartner_CompanyCode As New GBString
    Private mvarPartner_Code As New GBString
    Private mvarContract_CompanyCode As New GBString
    Private mvarContract_Code As New GBString
    Private mvarPublicationRunning As New GBBoolean

    Public Property Partner_CompanyCode() As GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarPartner_CompanyCode = Value
        End Set
    End Property
    Public Property Partner_Code() As GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal Value As GBString)
            mvarPartner_Code = Value
        End Set
    End Property
    Public Property Contract_CompanyCode() As GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarContract_CompanyCode = Value
        End Set
    End Property
    Public Property Contract_Code() As GBString
        Get
            Return mvarContract_Code
        End Get
        Set(ByVal Value As GBString)
            mvarContract_Code = Value
        End Set
    End Property
    Public Property PublicationRunning() As GBBoolean
        Get
            Return mvarPublicationRunning
        End Get
        Set(ByVal Value As GBBoolean)
            mvarPublicationRunning = Value
        End Set
    End Property

    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MPartnerContract.AddNewLock(Me, GCommit)
    End Function
    Public Function Update(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MPartnerContract.UpdateLock(Me, GCommit)
    End Function
    Public Function Find(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString) As Boolean
        Find = GGlobal.MPartnerContract.FindLock _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GGlobal.MDB, Me)
    End Function
    Public Function Find(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString, ByVal mdb As GMDB) As Boolean
        Find = GGlobal.MPartnerContract.FindLock _
        (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, mdb, Me)
    End Function

    ''' <summary>
    ''' The in-memory flag is set before the write. If UpdateLock returns False, this object still
    ''' reports True while storage may not.
    ''' </summary>
    Public Function Lock(ByVal GCommit As Boolean) As Boolean
        mvarPublicationRunning.Value = True
        Return GGlobal.MPartnerContract.UpdateLock(Me, GCommit)
    End Function

    ''' <summary>
    ''' Mirror of Lock: clears the flag in memory first, then writes it with UpdateLock and the
    ''' caller's GCommit.
    ''' </summary>
    Public Function UnLock(ByVal GCommit As Boolean) As Boolean
        mvarPublicationRunning.Value = False
        Return GGlobal.MPartnerContract.UpdateLock(Me, GCommit)
    End Function

    ''' <summary>
    ''' Passes Me to FindLock as the record to fill, then returns the loaded flag. A lock record
    ''' that cannot be found reads as not running, so a link without a lock record counts as idle.
    ''' </summary>
    Public Function IsPublicationRunning(Partner_CompanyCode As GBString, Partner_Code As GBString, Contract_CompanyCode As GBString, Contract_Code As GBString, mdb As GMDB) As Boolean
        If GGlobal.MPartnerContract.FindLock(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, mdb, Me) Then
            Return mvarPublicationRunning.Value
        Else
            Return False
        End If
    End Function
End Class
