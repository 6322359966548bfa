' Models contacts of three kinds (private persons, businesses and groups) as subclasses of one
' abstract base. The base holds the shared key (company code plus contact ID), a separate DTA
' contact ID and the common communication fields. Storage and lookups are handed to managers
' reached through GGlobal: MContact for the contact record, and MAddress and MAttribute for child
' rows tied to the same company code and contact ID. Each subclass constructor sets the protected
' contact type, and each subclass picks its own MContact update call. The base class's child-row
' helpers copy the owning key onto a new address or attribute before it is saved.
Imports GBasic

''' <summary>
''' Every field starts as a fresh, empty wrapper object, so the getters return Nothing only if a
''' caller assigned Nothing. Setters swap the wrapper object itself. A caller still holding the old
''' wrapper can change it without affecting this contact, while one holding the current wrapper
''' changes the contact by setting its Value.
''' </summary>
Public MustInherit Class GContact
    Private mvarCompanyCode As New GBString
    Private mvarContactID As New GBString
    Private mvarDTAContactID As New GBString

    Private mvarAbbreviation As New GBString
    Private mvarSalutation As New GBString
    Private mvarPhone As New GBString
    Private mvarMobilePhone As New GBString
    Private mvarFax As New GBString
    Private mvarEMail As New GBString
    Private mvarWebsite As New GBString

    Private mvarUpdateNeeded As New GBBoolean(False)

    ''' <summary>
    ''' Each subclass constructor in this file assigns its own member. None is only what the field
    ''' holds before that assignment runs.
    ''' </summary>
    Public Enum ContactTypeEnum
        None
        B2CContact
        B2BContact
        GroupContact
    End Enum
    ''' <summary>
    ''' Protected so subclass constructors can set it; nothing in this class exposes it publicly.
    ''' </summary>
    Protected mvarContactType As ContactTypeEnum

#Region " properties "

    Public Property CompanyCode() As GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarCompanyCode = Value
        End Set
    End Property
    Public Property DTAContactID() As GBString
        Get
            Return mvarDTAContactID
        End Get
        Set(ByVal Value As GBString)
            mvarDTAContactID = Value
        End Set
    End Property
    Public Property ContactID() As GBString
        Get
            Return mvarContactID
        End Get
        Set(ByVal Value As GBString)
            mvarContactID = Value
        End Set
    End Property
    Public Property Abbreviation() As GBString
        Get
            Return mvarAbbreviation
        End Get
        Set(ByVal Value As GBString)
            mvarAbbreviation = Value
        End Set
    End Property

    Public Property Salutation() As GBString
        Get
            Return mvarSalutation
        End Get
        Set(ByVal Value As GBString)
            mvarSalutation = Value
        End Set
    End Property

    Public Property Phone() As GBString
        Get
            Return mvarPhone
        End Get
        Set(ByVal Value As GBString)
            mvarPhone = Value
        End Set
    End Property
    Public Property MobilePhone() As GBString
        Get
            Return mvarMobilePhone
        End Get
        Set(ByVal Value As GBString)
            mvarMobilePhone = Value
        End Set
    End Property
    Public Property Fax() As GBString
        Get
            Return mvarFax
        End Get
        Set(ByVal Value As GBString)
            mvarFax = Value
        End Set
    End Property
    Public Property EMail() As GBString
        Get
            Return mvarEMail
        End Get
        Set(ByVal Value As GBString)
            mvarEMail = Value
        End Set
    End Property
    Public Property Website() As GBString
        Get
            Return mvarWebsite
        End Get
        Set(ByVal Value As GBString)
            mvarWebsite = Value
        End Set
    End Property
    Public Property UpdateNeeded() As GBBoolean
        Get
            Return mvarUpdateNeeded
        End Get
        Set(ByVal Value As GBBoolean)
            mvarUpdateNeeded = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each subclass maps these onto its own MContact call. B2C and B2B pass True as the second
    ''' argument for both Update overloads and False for UpdateContactData. Group contacts call the
    ''' same method for Update and UpdateContactData, with no flag.
    ''' </summary>
    Public MustOverride Function Delete(ByVal GCommit As Boolean) As Boolean
    Public MustOverride Function Update(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
    Public MustOverride Function Update(ByVal GCommit As Boolean) As Boolean
    Public MustOverride Function UpdateContactData(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean

    ''' <summary>
    ''' Inserts by handing the whole object to MContact, with the caller's connection and GCommit
    ''' passed through unchanged. The concrete type of Me tells the manager which kind of contact it
    ''' received.
    ''' </summary>
    Public Function AddNew(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.AddNewContact(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Passes the whole contact, not just its key. Address is ByRef, so the manager may assign a
    ''' different GAddress object to the caller's variable, not only fill the one passed in.
    ''' </summary>
    Public Function FindLastAddress(ByRef Address As GAddress) As Boolean
        Return GGlobal.MAddress.FindLastAddress(Me, Address)
    End Function
    ''' <summary>
    ''' Uses only CompanyCode and ContactID. No connection is passed, unlike DeleteAllAddresses,
    ''' which takes the caller's mdb.
    ''' </summary>
    Public Function GetAllAddresses(ByRef addresses As GCollectionGAddress) As Boolean
        Return GGlobal.MAddress.FindAllContactAddresses(CompanyCode, ContactID, addresses)
    End Function

    ''' <summary>
    ''' Always reads through the shared GGlobal.MDB; there is no overload taking a caller's
    ''' connection. The list is ByRef, so the manager may replace the caller's list object.
    ''' </summary>
    Public Function GetAllAttributes(ByRef attributes As List(Of GContactAttribute)) As Boolean
        Return GGlobal.MAttribute.GetAllContactAttributes(CompanyCode, ContactID, GGlobal.MDB, attributes)
    End Function

    ''' <summary>
    ''' Deletes child addresses by key values only, whereas DeleteAllAttributes hands over the whole
    ''' contact. To group this with other writes, the pattern shown in
    ''' GPartnerContract.DeleteCascade applies: the outer call owns the transaction and inner calls
    ''' receive False.
    ''' </summary>
    Public Function DeleteAllAddresses(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MAddress.DeleteAllContactAddresses _
        (CompanyCode, ContactID, mdb, GCommit)
    End Function

    Public Function DeleteAllAttributes(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MAttribute.DeleteAllContactAttributes(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Overwrites the address's owner key with this contact's current key values. The values are
    ''' copied, not the wrapper objects, so later changes to this contact's key do not reach the
    ''' address. CompanyCode and ContactID must therefore be set before this is called. A new GUID
    ''' string replaces InternalRef on every call, so inserting the same GAddress object twice gives
    ''' two different InternalRef values.
    ''' </summary>
    Public Function AddNewAddress(ByVal address As GAddress, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        With address
            .Contact_CompanyCode.Value = CompanyCode.Value
            .Contact_ContactID.Value = ContactID.Value
            .InternalRef.Value = System.Guid.NewGuid().ToString()
        End With
        Return address.AddNew(mdb, GCommit)
    End Function

    ''' <summary>
    ''' Same owner stamping as AddNewAddress, but no InternalRef is generated; the attribute keeps
    ''' whatever other identity fields it already holds.
    ''' </summary>
    Public Function AddNewAttribute(attribute As GContactAttribute, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        With attribute
            .Contact_CompanyCode.Value = CompanyCode.Value
            .Contact_ContactID.Value = ContactID.Value
        End With
        Return attribute.AddNew(mdb, GCommit)
    End Function

    ''' <summary>
    ''' Because GContact is MustInherit, any non-Nothing result is an instance of one of the
    ''' subclasses. Callers test it with TypeOf, or cast it, to reach subclass fields such as names
    ''' or IBAN.
    ''' </summary>
    Public Shared Function GetContact(CompanyCode As GBString, ContactId As GBString, mdb As GMDB) As GContact
        Return GGlobal.MContact.GetContact(CompanyCode, ContactId, mdb)
    End Function

    ''' <summary>
    ''' Convenience overload that runs the lookup above on the shared GGlobal.MDB.
    ''' </summary>
    Public Shared Function GetContact(CompanyCode As GBString, ContactId As GBString) As GContact
        Return GetContact(CompanyCode, ContactId, GGlobal.MDB)
    End Function

    ''' <summary>
    ''' A separate MContact lookup from GetContact; it has no connection overload and always uses
    ''' GGlobal.MDB.
    ''' </summary>
    Public Shared Function GetContactWithDtaId(companyCode As GBString, contactId As GBString) As GContact
        Return GGlobal.MContact.GetContactWithDtaId(companyCode, contactId, GGlobal.MDB)
    End Function
End Class
Public Class GCollectionGContact : Inherits GGenericCollection(Of GContact)
End Class

Public Class GB2CContact : Inherits GContact
    Private mvarTitle As New GBString
    Private mvarFirstName As New GBString
    Private mvarMiddleName As New GBString
    Private mvarLastName As New GBString
    Private mvarAdditionalFirstName As New GBString
    Private mvarAdditionalLastName As New GBString
    Private mvarGender As GDeclaration.EGender

    Private mvarBirthDate As New GBDate
    Private mvarNationality As New GBString
    Private mvarAcceptsMailing As New GBBoolean
    Private mvarClientCode As New GBString
    ''' <summary>
    ''' A plain byte array, unlike the wrapped fields. It starts as Nothing, and the getter returns
    ''' the same array instance, so writing into the returned array changes this contact's photo.
    ''' </summary>
    Private mvarPhoto As Byte()
    Public Property Title() As GBString
        Get
            Return mvarTitle
        End Get
        Set(ByVal Value As GBString)
            mvarTitle = Value
        End Set
    End Property
    Public Property FirstName() As GBString
        Get
            Return mvarFirstName
        End Get
        Set(ByVal Value As GBString)
            mvarFirstName = Value
        End Set
    End Property
    Public Property MiddleName() As GBString
        Get
            Return mvarMiddleName
        End Get
        Set(ByVal Value As GBString)
            mvarMiddleName = Value
        End Set
    End Property
    Public Property LastName() As GBString
        Get
            Return mvarLastName
        End Get
        Set(ByVal Value As GBString)
            mvarLastName = Value
        End Set
    End Property
    Public Property AdditionalFirstName() As GBString
        Get
            Return mvarAdditionalFirstName
        End Get
        Set(ByVal Value As GBString)
            mvarAdditionalFirstName = Value
        End Set
    End Property
    Public Property AdditionalLastName() As GBString
        Get
            Return mvarAdditionalLastName
        End Get
        Set(ByVal Value As GBString)
            mvarAdditionalLastName = Value
        End Set
    End Property
    Public Property Gender() As GDeclaration.EGender
        Get
            Return mvarGender
        End Get
        Set(ByVal Value As GDeclaration.EGender)
            mvarGender = Value
        End Set
    End Property
    Public Property BirthDate() As GBDate
        Get
            Return mvarBirthDate
        End Get
        Set(ByVal Value As GBDate)
            mvarBirthDate = Value
        End Set
    End Property
    Public Property Nationality() As GBString
        Get
            Return mvarNationality
        End Get
        Set(ByVal Value As GBString)
            mvarNationality = Value
        End Set
    End Property
    Public Property AcceptsMailing() As GBBoolean
        Get
            Return mvarAcceptsMailing
        End Get
        Set(ByVal Value As GBBoolean)
            mvarAcceptsMailing = Value
        End Set
    End Property
    Public Property ClientCode() As GBString
        Get
            Return mvarClientCode
        End Get
        Set(ByVal Value As GBString)
            mvarClientCode = Value
        End Set
    End Property
    Public Property Photo() As Byte()
        Get
            Return mvarPhoto
        End Get
        Set(ByVal Value As Byte())
            mvarPhoto = Value
        End Set
    End Property

    ''' <summary>
    ''' BirthDate starts as a null date rather than a default DateTime value, Gender as ENone and
    ''' AcceptsMailing explicitly False. An unfilled person contact therefore carries no birth date
    ''' and no gender.
    ''' </summary>
    Sub New()
        mvarBirthDate.SetDateTimeNull()
        mvarGender = GDeclaration.EGender.ENone
        mvarAcceptsMailing.Value = False
        mvarContactType = ContactTypeEnum.B2CContact
    End Sub
    ''' <summary>
    ''' Takes no connection, unlike AddNew and Update(mdb, GCommit). All three contact kinds delete
    ''' through the same manager call.
    ''' </summary>
    Public Overrides Function Delete(ByVal GCommit As Boolean) As Boolean
        Delete = GGlobal.MContact.DeleteContact(CompanyCode, ContactID, GCommit)
    End Function
    ''' <summary>
    ''' Differs from UpdateContactData only in passing True as the second argument to
    ''' UpdateB2CContact.
    ''' </summary>
    Public Overrides Function Update(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MContact.UpdateB2CContact(Me, True, mdb, GCommit)
    End Function
    ''' <summary>
    ''' Same call as above, on the shared GGlobal.MDB instead of a caller's connection.
    ''' </summary>
    Public Overrides Function Update(ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MContact.UpdateB2CContact(Me, True, GGlobal.MDB, GCommit)
    End Function
    Public Overrides Function UpdateContactData(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.UpdateB2CContact(Me, False, mdb, GCommit)
    End Function
End Class
Public Class GB2BContact : Inherits GContact
    Private mvarName As New GBString
    Private mvarDescription As New GBString
    Private mvarAdditionalName As New GBString
    Private mvarIban As New GBString
    Private mvarContractCustomer_CompanyCode As New GBString
    Private mvarContractCustomer_Code As New GBString
    Private mvarUnique_Id As New GBString

    Public Property Name() As GBString
        Get
            Return mvarName
        End Get
        Set(ByVal Value As GBString)
            mvarName = Value
        End Set
    End Property
    Public Property Description() As GBString
        Get
            Return mvarDescription
        End Get
        Set(ByVal Value As GBString)
            mvarDescription = Value
        End Set
    End Property
    Public Property AdditionalName() As GBString
        Get
            Return mvarAdditionalName
        End Get
        Set(ByVal Value As GBString)
            mvarAdditionalName = Value
        End Set
    End Property
    Public Property Iban() As GBString
        Get
            Return mvarIban
        End Get
        Set(ByVal Value As GBString)
            mvarIban = Value
        End Set
    End Property
    Public Property Unique_Id() As GBString
        Get
            Return mvarUnique_Id
        End Get
        Set(ByVal Value As GBString)
            mvarUnique_Id = Value
        End Set
    End Property
    Public Property ContractCustomer_CompanyCode() As GBString
        Get
            Return mvarContractCustomer_CompanyCode
        End Get
        Set(ByVal Value As GBString)
            mvarContractCustomer_CompanyCode = Value
        End Set
    End Property
    Public Property ContractCustomer_Code() As GBString
        Get
            Return mvarContractCustomer_Code
        End Get
        Set(ByVal Value As GBString)
            mvarContractCustomer_Code = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the contact type is set; the B2B fields keep their fresh, empty wrappers.
    ''' </summary>
    Sub New()
        mvarContactType = ContactTypeEnum.B2BContact
    End Sub

    Public Overrides Function Delete(ByVal GCommit As Boolean) As Boolean
        Delete = GGlobal.MContact.DeleteContact(CompanyCode, ContactID, GCommit)
    End Function
    Public Overrides Function Update(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MContact.UpdateB2BContact(Me, True, mdb, GCommit)
    End Function
    Public Overrides Function Update(ByVal GCommit As Boolean) As Boolean
        Update = GGlobal.MContact.UpdateB2BContact(Me, True, GGlobal.MDB, GCommit)
    End Function

    Public Overrides Function UpdateContactData(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.UpdateB2BContact(Me, False, mdb, GCommit)
    End Function
End Class

Public Class GGroupContact : Inherits GContact
    Private mvarName As New GBString
    Private mvarDescription As New GBString
    Public Property Name() As GBString
        Get
            Return mvarName
        End Get
        Set(ByVal Value As GBString)
            mvarName = Value
        End Set
    End Property
    Public Property Description() As GBString
        Get
            Return mvarDescription
        End Get
        Set(ByVal Value As GBString)
            mvarDescription = Value
        End Set
    End Property
    Sub New()
        mvarContactType = ContactTypeEnum.GroupContact
    End Sub

    Public Overrides Function Delete(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.DeleteContact(CompanyCode, ContactID, GCommit)
    End Function
    ''' <summary>
    ''' No True/False flag exists for groups, so both Update overloads and UpdateContactData reach
    ''' the same manager call and differ only in which connection they use.
    ''' </summary>
    Public Overrides Function Update(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.UpdateGroupContact(Me, mdb, GCommit)
    End Function
    Public Overrides Function Update(ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.UpdateGroupContact(Me, GGlobal.MDB, GCommit)
    End Function

    Public Overrides Function UpdateContactData(ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Return GGlobal.MContact.UpdateGroupContact(Me, mdb, GCommit)
    End Function
End Class
