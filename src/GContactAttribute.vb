''' <summary>
''' Represents one keyed string attribute of a contact, identified by the contact's company code and
''' contact ID plus a key. Find loads the attribute through the attribute store using the global
''' database connection. The two AddNew overloads insert it, one on a given connection and one on
''' the global connection, and both pass the commit flag through.
''' </summary>
Public Class GContactAttribute

    Public Sub New(Contact As GContact,
                   AKey As GBasic.GBString,
                   StringValue As GBasic.GBString)
        ' Copies the string values into this object's own GBStrings, so changing the contact's or
        ' the arguments' values afterwards does not alter this attribute. The parameterless
        ' constructor leaves all four fields empty.
        mvarContact_CompanyCode.Value = Contact.CompanyCode.Value
        mvarContact_ContactID.Value = Contact.ContactID.Value
        mvarAKey.Value = AKey.Value
        mvarStringValue.Value = StringValue.Value
    End Sub

    Public Sub New()
    End Sub

    Private mvarContact_CompanyCode As New GBasic.GBString
    Private mvarContact_ContactID As New GBasic.GBString
    Private mvarAKey As New GBasic.GBString
    Private mvarStringValue As New GBasic.GBString

    Public Property Contact_CompanyCode() As GBasic.GBString
        Get
            Contact_CompanyCode = mvarContact_CompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            ' Stores the caller's GBString itself, so the attribute and the caller share it
            ' afterwards; the other setters here do the same.
            mvarContact_CompanyCode = Value
        End Set
    End Property

    Public Property Contact_ContactID() As GBasic.GBString
        Get
            Contact_ContactID = mvarContact_ContactID
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarContact_ContactID = Value
        End Set
    End Property

    Public Property AKey() As GBasic.GBString
        Get
            AKey = mvarAKey
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarAKey = Value
        End Set
    End Property

    Public Property StringValue() As GBasic.GBString
        Get
            StringValue = mvarStringValue
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarStringValue = Value
        End Set
    End Property

    ' well known attribute keys are defined followed by the construkted key sostructure: key.value
    Public Const G7CRMCODE As String = "G7CRMCODE"
    Public Const EXTERNALREF As String = "EXTERNALREF"
    Public Const G7B2BCODE As String = "G7B2BCODE"
    Public Const G7CLIENTTYPE As String = "G7CLIENTTYPE"

    ' Find attribute
    Public Overloads Function Find(ByVal Contact As GContact, ByVal AKey As GBasic.GBString) As Boolean
        ' The company code and contact ID come from the Contact argument, not from this object's
        ' fields, and Me is passed to the store as the target of the lookup.
        Find = FendeVo.GGlobal.MAttribute.FindContactAttribute(Contact.CompanyCode, Contact.ContactID, AKey, FendeVo.GGlobal.MDB, Me)
    End Function

    ' Add new attribute
    Public Function AddNew(ByVal mdb As GBasic.GMDB, ByVal GCommit As Boolean) As Boolean
        AddNew = FendeVo.GGlobal.MAttribute.AddNewContactAttribute(Me, mdb, GCommit)
    End Function

    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        AddNew = FendeVo.GGlobal.MAttribute.AddNewContactAttribute(Me, FendeVo.GGlobal.MDB, GCommit)
    End Function

End Class
