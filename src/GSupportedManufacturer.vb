''' <summary>
''' Class representing list of supported manufacturer codes
''' </summary>
Public Class GSupportedManufacturer
    Private mvarCompanyCode As New GBasic.GBString
    Private mvarManufacturerCode As New GBasic.GBString
    Private mvarManufacturerLabel As New GBasic.GBString

    ''' <summary>
    ''' Build a new supported manufacturer
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Build a new supported manufacturer
    ''' </summary>
    Public Sub New(CompanyCode As GBasic.GBString, ManufacturerCode As GBasic.GBString, ManufacturerLabel As GBasic.GBString)
        ' Copies each argument's Value into the field objects created at declaration, rather than
        ' keeping the argument objects themselves.
        mvarCompanyCode.Value = CompanyCode.Value
        mvarManufacturerCode.Value = ManufacturerCode.Value
        mvarManufacturerLabel.Value = ManufacturerLabel.Value
    End Sub

    ''' <summary>
    ''' Codes 24, 25 and 26, and any code below 8, count as defaults. For example, 3 and 25 give
    ''' True, while 8 and 23 give False; negative codes are below 8 and also give True.
    ''' </summary>
    Public Shared Function IsDefaultManufacturer(ManufacturerCode As Integer) As Boolean
        Select Case ManufacturerCode
            Case 24, 25, 26
                IsDefaultManufacturer = True
            Case Else
                IsDefaultManufacturer = (ManufacturerCode < 8)
        End Select
    End Function

    Public Property CompanyCode As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            ' The setters copy Value into the existing field instead of replacing it, so a
            ' reference obtained earlier from the getter sees the new value.
            mvarCompanyCode.Value = value.Value
        End Set
    End Property

    Public Property ManufacturerLabel As GBasic.GBString
        Get
            Return mvarManufacturerLabel
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarManufacturerLabel.Value = value.Value
        End Set
    End Property

    Public Property ManufacturerCode As GBasic.GBString
        Get
            Return mvarManufacturerCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarManufacturerCode.Value = value.Value
        End Set
    End Property

End Class
