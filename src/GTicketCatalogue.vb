' Stores a ticket catalogue text for one partner contract, keyed by partner and contract codes,
' and saves or deletes it through the shared GGlobal.MTicketCatalogue manager. The two-argument
' constructor copies the key from a partner contract, while the parameterless one leaves all codes
' empty. Contract_Code has no setter, so that constructor is the only place in this class that
' fills it.
Option Explicit On
Option Strict On
Public Class GTicketCatalogue
    Private mvarPartner_CompanyCode As New GBasic.GBString
    Private mvarPartner_Code As New GBasic.GBString
    Private mvarContract_CompanyCode As New GBasic.GBString
    Private mvarContract_Code As New GBasic.GBString
    Private mvarCatalogue As New GBasic.GBString
    ''' <summary>
    ''' This field is Friend and also exposed through a public setter. Unlike in GPublishedTicket,
    ''' no constructor here sets it to null.
    ''' </summary>
    Friend mvarInsertDate As New GBasic.GBDate
    ' --- Key ---
    Public Property Partner_CompanyCode() As GBasic.GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarPartner_CompanyCode = Value
        End Set
    End Property
    Public Property Partner_Code() As GBasic.GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarPartner_Code = Value
        End Set
    End Property
    Public Property Contract_CompanyCode() As GBasic.GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarContract_CompanyCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only. It is set by the constructor that takes a partner contract or filled by Find, so
    ''' an instance from New() keeps an empty contract code until then.
    ''' </summary>
    Public ReadOnly Property Contract_Code() As GBasic.GBString
        Get
            Return mvarContract_Code
        End Get
    End Property
    ' --- Attributes ---
    Public Property InsertDate() As GBasic.GBDate
        Get
            Return mvarInsertDate
        End Get
        Set(ByVal Value As GBasic.GBDate)
            mvarInsertDate = Value
        End Set
    End Property
    Public Property Catalogue() As GBasic.GBString
        Get
            Return mvarCatalogue
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCatalogue = Value
        End Set
    End Property
    ' --- Contructors Term ---
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies each key value out of the partner contract into this instance's own GBString objects,
    ''' so the catalogue does not share them with wpwc. Later edits to the contract therefore leave
    ''' the catalogue unchanged.
    ''' </summary>
    Public Sub New(ByVal wpwc As FendeVo.GPartnerContract, ByVal catalogue As String)
        mvarPartner_CompanyCode.Value = wpwc.Partner_CompanyCode.Value
        mvarPartner_Code.Value = wpwc.Partner_Code.Value
        mvarContract_CompanyCode.Value = wpwc.Contract_CompanyCode.Value
        mvarContract_Code.Value = wpwc.Contract_Code.Value
        mvarCatalogue.Value = catalogue
    End Sub
    ' --- Methods Term ---
    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        ' Returns the manager's result through the function name, and GCommit goes through
        ' unchanged.
        AddNew = GGlobal.MTicketCatalogue.AddNew(Me, GCommit)
    End Function
    Public Function Delete(ByVal GCommit As Boolean) As Boolean
        ' Deletion is handed to the same manager with this whole instance, key fields included,
        ' and its Boolean result is returned.
        Delete = GGlobal.MTicketCatalogue.Delete(Me, GCommit)
    End Function
End Class
