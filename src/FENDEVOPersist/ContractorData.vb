Imports GBasic
Namespace FENDEVOPersist
''' <summary>
''' Read-only holder for one contractor record and its four partner/contract codes; values are set
''' only through the constructor.
''' </summary>
Public Class ContractorData
    Private _PartnerCompanyCode As String
    Private _PartnerCode As String
    Private _ContractCompanyCode As String
    Private _ContractCode As String
    Private _Xml As String

    Sub New(partnerCompanyCode As String, partnerCode As String, contractCompanyCode As String, contractCode As String, xml As String)
        _PartnerCompanyCode = partnerCompanyCode
        _PartnerCode = partnerCode
        _ContractCompanyCode = contractCompanyCode
        _ContractCode = contractCode
        _Xml = xml
    End Sub

    Public ReadOnly Property PartnerCompanyCode As String
        Get
            Return _PartnerCompanyCode
        End Get
    End Property

    Public ReadOnly Property PartnerCode As String
        Get
            Return _PartnerCode
        End Get
    End Property

    Public ReadOnly Property ContractCompanyCode As String
        Get
            Return _ContractCompanyCode
        End Get
    End Property

    Public ReadOnly Property ContractCode As String
        Get
            Return _ContractCode
        End Get
    End Property

    Public ReadOnly Property Xml As String
        Get
            Return _Xml
        End Get
    End Property

    ''' <summary>
    ''' Looks the contractor up through GGlobal.MContractor with each code wrapped in a GBString. It
    ''' returns Nothing if the lookup reports failure or leaves the ByRef result as Nothing.
    ''' </summary>
    Public Shared Function Find(partnerCompanyCode As String, partnerCode As String, contractCompanyCode As String, contractCode As String, mdb As GBasic.GMDB) As ContractorData
        Dim contractor = New GContractor()
        If Not GGlobal.MContractor.Find(New GBasic.GBString(partnerCompanyCode), New GBasic.GBString(partnerCode), New GBasic.GBString(contractCompanyCode), New GBasic.GBString(contractCode), mdb, contractor) OrElse contractor Is Nothing Then
            Return Nothing
        End If
        ' The codes are copied from the stored record rather than from the arguments, and Xml
        ' receives the record's Contractor field.
        Return New ContractorData(contractor.Partner_CompanyCode.Value, contractor.Partner_Code.Value, contractor.Contract_CompanyCode.Value, contractor.Contract_Code.Value, contractor.Contractor.Value)
    End Function

End Class
End Namespace
