' Holds one supported chip type: a company code, an integer chip type code and a label, with both
' text fields kept as GBString instances that the object owns.
Imports GBasic

Public Class GSupportedChipType
    Private mvarCompanyCode As New GBasic.GBString
    Private mvarChipTypeCode As Int32
    Private mvarChipTypeLabel As New GBasic.GBString

    Public Sub New()
    End Sub

    Public Sub New(ByVal Contract_CompanyCode As GBasic.GBString, ByVal ChipTypeCode As Int32, ByVal ChipTypeLabel As GBasic.GBString)
        mvarCompanyCode.Value = Contract_CompanyCode.Value
        mvarChipTypeCode = ChipTypeCode
        mvarChipTypeLabel.Value = ChipTypeLabel.Value
    End Sub

    Public Property CompanyCode() As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            ' Copies Value into the held GBString instead of keeping the caller's instance, so
            ' later changes to value don't reach this object.
            mvarCompanyCode.Value = value.Value
        End Set
    End Property

    Public Property ChipTypeLabel() As GBasic.GBString
        Get
            Return mvarChipTypeLabel
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarChipTypeLabel.Value = value.Value
        End Set
    End Property

    Public Property ChipTypeCode() As Int32
        Get
            Return mvarChipTypeCode
        End Get
        Set(ByVal value As Int32)
            mvarChipTypeCode = value
        End Set
    End Property

End Class
