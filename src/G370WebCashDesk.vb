Imports GBasic

''' <summary>
''' Class representing a web cash desk
''' </summary>
Public Class G370WebCashDesk

    ''' <summary>
    ''' Partner Company Code
    ''' </summary>
    Private mvarCompanyCode As New GBString

    ''' <summary>
    ''' Partner contractor id for cashdesk
    ''' </summary>
    Private mvarContractorId As Integer

    ''' <summary>
    ''' CashDesk Id
    ''' </summary>
    Private mvarCashDeskId As Integer

    ''' <summary>
    ''' Partner Cash Desk User Name
    ''' </summary>
    Private mvarUserName As New GBString

    ''' <summary>
    ''' Cash Desk Password
    ''' </summary>
    Private mvarPassword As New GBString

    ''' <summary>
    ''' Client ID
    ''' </summary>
    Private mvarClientID As New GBString

    ''' <summary>
    ''' Ticket Seller ID
    ''' </summary>
    Private mvarTicketSellerId As New GBString

    ''' <summary>
    ''' Ticket Seller Name
    ''' </summary>
    Private mvarTicketSellerName As New GBString

    ''' <summary>
    ''' POP Name
    ''' </summary>
    Private mvarPointOfSaleName As New GBString

    ''' <summary>
    ''' Partner Company Code
    ''' </summary>
    Public Property CompanyCode As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarCompanyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Partner contractor id for cashdesk
    ''' </summary>
    Public Property ContractorId As Integer
        Get
            ' ContractorId and CashDeskId are plain Integers that start at 0. An unset id cannot
            ' be told apart from an id of 0.
            Return mvarContractorId
        End Get
        Set(ByVal value As Integer)
            mvarContractorId = value
        End Set
    End Property

    ''' <summary>
    ''' CashDesk Id
    ''' </summary>
    Public Property CashDeskId As Integer
        Get
            Return mvarCashDeskId
        End Get
        Set(ByVal value As Integer)
            mvarCashDeskId = value
        End Set
    End Property

    ''' <summary>
    ''' Client ID
    ''' </summary>
    Public Property ClientID As GBasic.GBString
        Get
            Return mvarClientID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Partner Cash Desk User Name
    ''' </summary>
    Public Property UserName As GBasic.GBString
        Get
            Return mvarUserName
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Cash Desk Password
    ''' </summary>
    Public Property Password As GBasic.GBString
        Get
            Return mvarPassword
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Ticket Seller ID
    ''' </summary>
    Public Property TicketSellerId() As GBasic.GBString
        Get
            Return mvarTicketSellerId
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarTicketSellerId = value
        End Set
    End Property

    ''' <summary>
    ''' Ticket Seller Name
    ''' </summary>
    Public Property TicketSellerName() As GBasic.GBString
        Get
            Return mvarTicketSellerName
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarTicketSellerName = value
        End Set
    End Property

    ''' <summary>
    ''' POP Name
    ''' </summary>
    Public Property PointOfSaleName() As GBasic.GBString
        Get
            Return mvarPointOfSaleName
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPointOfSaleName = value
        End Set
    End Property

    ''' <summary>
    ''' Obsolete: selects only by company and domain. Prefer the overloads below that take
    ''' CashDeskNumber.
    ''' </summary>
    <Obsolete("this function does not manage one cash desk per partner")>
    Public Function Find(CompanyCode As GBasic.GBString, ACDomain As Integer) As Boolean
        Return GGlobal.M370WebCashDesk.Find(CompanyCode, ACDomain, Me)
    End Function

    ''' <summary>
    ''' Obsolete for the same reason, even though a CashDeskId is given.
    ''' </summary>
    <Obsolete("this function does not manage one cash desk per partner")>
    Public Function Find(CompanyCode As GBasic.GBString, ACDomain As Integer, CashDeskId As Integer) As Boolean
        Return GGlobal.M370WebCashDesk.Find(CompanyCode, ACDomain, CashDeskId, Me)
    End Function

    ''' <summary>
    ''' Non-obsolete lookup: adds CashDeskNumber to company and domain, and passes this instance to
    ''' be filled.
    ''' </summary>
    Public Function Find(CompanyCode As GBasic.GBString, ACDomain As Integer, CashDeskNumber As GBasic.GBString) As Boolean
        Return GGlobal.M370WebCashDesk.Find(CompanyCode, ACDomain, CashDeskNumber, Me)
    End Function

    ''' <summary>
    ''' Same as above with CashDeskId also supplied.
    ''' </summary>
    Public Function Find(CompanyCode As GBasic.GBString, ACDomain As Integer, CashDeskId As Integer, CashDeskNumber As GBasic.GBString) As Boolean
        Return GGlobal.M370WebCashDesk.Find(CompanyCode, ACDomain, CashDeskId, CashDeskNumber, Me)
    End Function
End Class

''' <summary>
''' Typed collection of web cash desks, adding nothing beyond the base collection.
''' </summary>
Public Class GCollectionG370WebCashDesk
    Inherits GBasic.GGenericCollection(Of G370WebCashDesk)
    'quick cast to manage link
    Public Sub New()
        MyBase.New()
    End Sub
End Class
