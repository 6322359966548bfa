''' <summary>
''' Holds a company's configuration: payment-type codes, a control type, publish-warning flags, a
''' sale time limit and lists of supported languages and manufacturers. The constructor stores the
''' company code, sets the control type to none, gives the sale time limit its null state and turns
''' on every publish warning. Update saves the object by replacing the company's stored languages
''' and manufacturers with the two lists, then updating the config record. Subclasses call Update
''' with GCommit False from inside their own transaction, so the base save and their extra records
''' succeed or fail together.
''' </summary>
Public Class GConfig
    Public SupportedLanguages As New List(Of GSupportedLanguage)
    Public SupportedManufacturers As New List(Of GSupportedManufacturer)

    Public Sub New(CompanyCode As String)
        ' Copies the company code into the field's own GBString.
        mvarCompanyCode.Value = CompanyCode
        mvarACType = GDeclaration.EControlType.EDTACTNone
        mvarSaleTimeLimit.SetDateTimeNull()
        ' Adds up every value of EPublishWarning: the members are distinct powers of two, so the
        ' sum (15) means every warning is enabled.
        For Each warnLevel As Integer In [Enum].GetValues(GetType(GDeclaration.EPublishWarning))
            mvarPublishWarning += warnLevel
        Next
    End Sub

    Private mvarCompanyCode As New GBasic.GBString
    Private mvarB2CPaymentTypeCode As New GBasic.GBString

    Private mvarB2CPaymentTypeCompanyCode As New GBasic.GBString
    Private mvarB2CPaymentMoreInfoCode As New GBasic.GBString
    Private mvarB2CPaymentMoreInfoCompanyCode As New GBasic.GBString
    Private mvarOrderPaymentTypeCode As New GBasic.GBString
    Private mvarOrderPaymentTypeCompanyCode As New GBasic.GBString

    Private mvarACType As GDeclaration.EControlType
    ''' <summary>
    ''' Holds a sum of EPublishWarning values. The constructor sets it to the sum of all of them,
    ''' and the property reads and writes the sum unchanged.
    ''' </summary>
    Private mvarPublishWarning As Integer

    Private mvarSaleTimeLimit As New GBasic.GBDate
    Private mvarPITCash As New GBasic.GBString
    Private mvarPITCreditCard As New GBasic.GBString
    Private mvarAddPayment1 As New GBasic.GBString
    Private mvarAddPayment2 As New GBasic.GBString
    Private mvarAddPay1Attribute As New GBasic.GBString
    Private mvarAddPay2Attribute As New GBasic.GBString

#Region " Public Properties "

    Public Property CompanyCode() As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            ' Copies the incoming string into the existing GBString, so an object returned earlier
            ' by the getter sees the new value. Passing Nothing raises a NullReferenceException
            ' here. B2CPaymentTypeCode behaves the same way.
            mvarCompanyCode.Value = Value.Value
        End Set
    End Property

    Public Property B2CPaymentTypeCode() As GBasic.GBString
        Get
            Return mvarB2CPaymentTypeCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarB2CPaymentTypeCode.Value = Value.Value
        End Set
    End Property

    Public Property B2CPaymentMoreInfoCode() As GBasic.GBString
        Get
            Return mvarB2CPaymentMoreInfoCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            ' Unlike the two setters above, this one and every GBString setter below it store the
            ' caller's object itself. The config and the caller then share one GBString, so a
            ' later change made through either reference shows in both.
            mvarB2CPaymentMoreInfoCode = Value
        End Set
    End Property

    Public Property B2CPaymentTypeCompanyCode() As GBasic.GBString
        Get
            Return mvarB2CPaymentTypeCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarB2CPaymentTypeCompanyCode = Value
        End Set
    End Property

    Public Property B2CPaymentMoreInfoCompanyCode() As GBasic.GBString
        Get
            Return mvarB2CPaymentMoreInfoCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarB2CPaymentMoreInfoCompanyCode = Value
        End Set
    End Property

    Public Property ACType() As GDeclaration.EControlType
        Get
            Return mvarACType
        End Get
        Set(ByVal Value As GDeclaration.EControlType)
            mvarACType = Value
        End Set
    End Property

    Public Property PublishWarning() As Integer
        Get
            Return mvarPublishWarning
        End Get
        Set(ByVal Value As Integer)
            mvarPublishWarning = Value
        End Set
    End Property


    Public Property OrderPaymentTypeCompanyCode() As GBasic.GBString
        Get
            Return mvarOrderPaymentTypeCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarOrderPaymentTypeCompanyCode = Value
        End Set
    End Property

    Public Property OrderPaymentTypeCode() As GBasic.GBString
        Get
            Return mvarOrderPaymentTypeCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarOrderPaymentTypeCode = Value
        End Set
    End Property

    Public Property SaleTimeLimit() As GBasic.GBDate
        Get
            Return mvarSaleTimeLimit
        End Get
        Set(ByVal Value As GBasic.GBDate)
            mvarSaleTimeLimit = Value
        End Set
    End Property

    Public Property PITCash() As GBasic.GBString
        Get
            Return mvarPITCash
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarPITCash = Value
        End Set
    End Property

    Public Property PITCreditCard() As GBasic.GBString
        Get
            Return mvarPITCreditCard
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarPITCreditCard = Value
        End Set
    End Property

    Public Property AddPayment1() As GBasic.GBString
        Get
            Return mvarAddPayment1
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAddPayment1 = Value
        End Set
    End Property

    Public Property AddPayment2() As GBasic.GBString
        Get
            Return mvarAddPayment2
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAddPayment2 = Value
        End Set
    End Property

    Public Property AddPay1Attribute() As GBasic.GBString
        Get
            Return mvarAddPay1Attribute
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAddPay1Attribute = Value
        End Set
    End Property

    Public Property AddPay2Attribute() As GBasic.GBString
        Get
            Return mvarAddPay2Attribute
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAddPay2Attribute = Value
        End Set
    End Property

#End Region ' Public Properties

    ''' <summary>
    ''' Returns True only if every step succeeds. Each step runs only while the result is still
    ''' True, so the first failure skips all the remaining steps. When GCommit is True, it opens a
    ''' transaction here and passes the final result to EndTransaction.
    ''' </summary>
    Public Overridable Function Update(ByVal GCommit As Boolean) As Boolean

        Update = True

        If (GCommit = True) Then
            Update = FendeVo.GGlobal.MDB.BeginTransaction()
        End If

        If (Update = True) Then
            ' Delete Supported Language
            Update = FendeVo.GGlobal.MSupportedLanguage.DeleteAllFromCompany(mvarCompanyCode, False)
        End If

        ' New languages are added only after the delete for the company code succeeded, so the
        ' stored set ends up matching SupportedLanguages exactly. An empty list leaves the company
        ' with no languages.
        If (Update = True) Then
            For Each supportedLanguage As GSupportedLanguage In SupportedLanguages
                Update = FendeVo.GGlobal.MSupportedLanguage.AddNew(supportedLanguage, False)
                If Not Update Then
                    Exit For
                End If
            Next
        End If

        If (Update = True) Then
            ' Delete Supported Manufacturers
            Update = FendeVo.GGlobal.MSupportedManufacturer.DeleteAllFromCompany(mvarCompanyCode, False)
        End If

        If (Update = True) Then
            ' Manufacturers follow the same delete-then-add pattern, so an empty
            ' SupportedManufacturers list removes all of the company's manufacturers.
            For Each supportedManufacturer As GSupportedManufacturer In SupportedManufacturers
                Update = FendeVo.GGlobal.MSupportedManufacturer.AddNew(supportedManufacturer, False)
                If Not Update Then
                    Exit For
                End If
            Next
        End If

        If (Update = True) Then
            ' The config record itself is written last, after both child lists have been saved.
            Update = FendeVo.GGlobal.MConfig.Update(Me, False)
        End If

        If (GCommit = True) Then
            ' This runs even when BeginTransaction returned False, in which case EndTransaction
            ' receives False.
            FendeVo.GGlobal.MDB.EndTransaction(Update)
        End If

    End Function

End Class
