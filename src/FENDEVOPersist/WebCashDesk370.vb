Namespace FENDEVOPersist
''' <summary>
''' Read-only copy of one web cash desk's settings, taken from a G370WebCashDesk when Config370 is
''' built.
''' </summary>
Public Class WebCashDesk370
    Private _CompanyCode As String
    Private _ContractorId As Integer
    Private _UserName As String
    Private _Password As String
    Private _ClientID As String
    Private _TicketSellerId As String
    Private _TicketSellerName As String
    Private _PointOfSaleName As String

    Sub New(w As G370WebCashDesk)
        ' Optional text settings use ?., so a missing value becomes Nothing. TicketSellerId below
        ' reads .Value directly, so that setting must be present.
        _CompanyCode = w.CompanyCode?.Value
        ' ContractorId is copied as is, with no null handling.
        _ContractorId = w.ContractorId
        _UserName = w.UserName?.Value
        _Password = w.Password?.Value
        _ClientID = w.ClientID?.Value
        _TicketSellerId = w.TicketSellerId.Value
        _TicketSellerName = w.TicketSellerName?.Value
        _PointOfSaleName = w.PointOfSaleName?.Value
    End Sub

    Public ReadOnly Property CompanyCode As String
        Get
            Return _CompanyCode
        End Get
    End Property

    Public ReadOnly Property ContractorId As Integer
        Get
            Return _ContractorId
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            Return _UserName
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return _Password
        End Get
    End Property

    Public ReadOnly Property ClientID As String
        Get
            Return _ClientID
        End Get
    End Property

    Public ReadOnly Property TicketSellerId As String
        Get
            Return _TicketSellerId
        End Get
    End Property

    Public ReadOnly Property TicketSellerName As String
        Get
            Return _TicketSellerName
        End Get
    End Property

    Public ReadOnly Property PointOfSaleName As String
        Get
            Return _PointOfSaleName
        End Get
    End Property

End Class
End Namespace
