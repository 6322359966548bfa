' Pairs a company code with one supported list language, and offers a constructor that fills both.
Option Explicit On
Option Strict On
Public Class GSupportedLanguage
    Private mvarCompanyCode As New GBasic.GBString
    Public Property CompanyCode() As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCompanyCode = Value
        End Set
    End Property
    Private mvarLanguageCode As GData.GDeclaration.EListLanguage
    Public Property LanguageCode() As GData.GDeclaration.EListLanguage
        Get
            Return mvarLanguageCode
        End Get
        Set(ByVal Value As GData.GDeclaration.EListLanguage)
            mvarLanguageCode = Value
        End Set
    End Property
    Public Sub New(ByVal CompanyCode As GBasic.GBString, ByVal LanguageCode As GData.GDeclaration.EListLanguage)
        ' Copies the string value into this instance's own GBString instead of keeping the
        ' caller's object, so later changes to the argument do not reach this record.
        mvarCompanyCode.Value = CompanyCode.Value
        mvarLanguageCode = LanguageCode
    End Sub
    Public Sub New()
    End Sub
End Class
