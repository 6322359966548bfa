''' <summary>
''' Class representing an address linked to a contact
''' </summary>
Public Class GAddress


    ''' <summary>
    ''' company code of the address's contact
    ''' </summary>
    Private mvarContact_CompanyCode As New GBasic.GBString

    ''' <summary>
    ''' internal random reference allowing to identify the address (used for primary key, do not send to third integrator)
    ''' </summary>
    Private mvarInternalRef As New GBasic.GBString

    ''' <summary>
    ''' internal ID of the address's contact
    ''' </summary>
    Private mvarContact_ContactID As New GBasic.GBString

    ''' <summary>
    ''' position of the address corresponding to this address
    ''' </summary>
    Private mvarPosition As Integer

    Private mvarFirstAddress As New GBasic.GBString
    Private mvarSecondAddress As New GBasic.GBString
    Private mvarThirdAddress As New GBasic.GBString
    Private mvarFourthAddress As New GBasic.GBString
    Private mvarCity As New GBasic.GBString
    Private mvarPostalCode As New GBasic.GBString
    Private mvarRegion As New GBasic.GBString
    Private mvarCountry As New GBasic.GBString

    ''' <summary>
    ''' company code of the address's contact
    ''' </summary>
    Public Property Contact_CompanyCode As GBasic.GBString
        Get
            Return mvarContact_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContact_CompanyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Internal Reference, any modification will be lost
    ''' </summary>
    Public Property InternalRef As GBasic.GBString
        Get
            Return mvarInternalRef
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarInternalRef = value
        End Set
    End Property

    ''' <summary>
    ''' internal ID of the address's contact
    ''' </summary>
    Public Property Contact_ContactID As GBasic.GBString
        Get
            Return mvarContact_ContactID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContact_ContactID = value
        End Set
    End Property

    Public Property Position As Integer
        Get
            Return mvarPosition
        End Get
        Set(ByVal value As Integer)
            mvarPosition = value
        End Set
    End Property

    Public Property FirstAddress As GBasic.GBString
        Get
            Return mvarFirstAddress
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarFirstAddress = value
        End Set
    End Property

    Public Property SecondAddress As GBasic.GBString
        Get
            Return mvarSecondAddress
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarSecondAddress = value
        End Set
    End Property

    Public Property ThirdAddress As GBasic.GBString
        Get
            Return mvarThirdAddress
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarThirdAddress = value
        End Set
    End Property

    Public Property FourthAddress As GBasic.GBString
        Get
            Return mvarFourthAddress
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarFourthAddress = value
        End Set
    End Property

    Public Property City As GBasic.GBString
        Get
            Return mvarCity
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarCity = value
        End Set
    End Property

    Public Property Region As GBasic.GBString
        Get
            Return mvarRegion
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarRegion = value
        End Set
    End Property

    Public Property Country As GBasic.GBString
        Get
            Return mvarCountry
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarCountry = value
        End Set
    End Property

    Public Property PostalCode As GBasic.GBString
        Get
            Return mvarPostalCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPostalCode = value
        End Set
    End Property

    ''' <summary>
    ''' There is no overload using the shared connection, so the caller must supply one. GCommit is
    ''' passed through.
    ''' </summary>
    Public Function AddNew(mdb As GBasic.GMDB, GCommit As Boolean) As Boolean
        AddNew = GGlobal.MAddress.AddNewAddress(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Deletes by the three key fields as they stand at call time. Changing InternalRef after
    ''' loading targets a different row.
    ''' </summary>
    Public Function Delete(GCommit As Boolean) As Boolean
        Delete = GGlobal.MAddress.DeleteAddress(mvarContact_CompanyCode, mvarContact_ContactID, mvarInternalRef, GCommit)
    End Function

    ''' <summary>
    ''' Looks up by the arguments, not by this object's current keys, and passes this instance to be
    ''' filled.
    ''' </summary>
    Public Function Find(Contact_CompanyCode As GBasic.GBString, Contact_ContactID As GBasic.GBString, InternalRef As GBasic.GBString) As Boolean
        Find = GGlobal.MAddress.FindAddress(Contact_CompanyCode, Contact_ContactID, InternalRef, Me)
    End Function

    ''' <summary>
    ''' Every instance gets a fresh GUID string, so two addresses built separately never share an
    ''' InternalRef before saving.
    ''' </summary>
    Public Sub New()
        'Make a primary key available at creation of the object
        mvarInternalRef.Value = Guid.NewGuid().ToString()
    End Sub

End Class

''' <summary>
''' Typed collection of addresses, adding nothing beyond the base collection.
''' </summary>
Public Class GCollectionGAddress
    Inherits GBasic.GGenericCollection(Of GAddress)
    'quick cast to manage link
    Public Sub New()
        MyBase.New()
    End Sub
End Class
