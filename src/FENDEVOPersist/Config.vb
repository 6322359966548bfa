' Wraps a GConfig in a Config subclass chosen by its concrete settings class, copying the company
' code and access-control type. Retrieve loads the settings for a company code and passes them
' through FromConfig.
Imports GBasic
Imports GData

Namespace FENDEVOPersist
Public MustInherit Class Config

  Private _CompanyCode As String
  Private _ACType As GDeclaration.EControlType

  Public Sub New(config As GConfig)
    ' The null-conditional access gives Nothing when CompanyCode is Nothing.
    Me._CompanyCode=config.CompanyCode?.Value
    Me._ACType= config.ACType
  end sub

  Public ReadOnly Property CompanyCode() As String
    Get
      Return _CompanyCode
    End Get
  End Property

  Public ReadOnly Property ACType() As GDeclaration.EControlType
    Get
      Return Me._ACType
    End Get
  End Property

  Public Shared Function FromConfig(config As GConfig) As Config

    If config Is Nothing Then
      Return Nothing
    end If

    ' Exact runtime type comparison, so a class derived from G370Config or GHS2Config matches
    ' neither branch.
    If config.GetType Is GetType(G370Config) Then
      Return New Config370(CType(config, G370Config))
    ElseIf config.GetType Is GetType(GHS2Config) Then
      Return New ConfigHS2(CType(config, GHS2Config))
    Elseif config.ACType = GDeclaration.EControlType.EDTACTNone Then
      return new ConfigNAC(config)
    Else
      Return Nothing
    End If

  End Function


  Public Shared Function Retrieve(CompanyCode As String, mdb As GMDB) As Config
    Return FromConfig(GGDta.GetConfig(new GBString(CompanyCode), mdb))
  End Function

End Class
End Namespace
