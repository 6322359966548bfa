Imports Xunit

''' <summary>Contacts of the three kinds, their addresses and attributes; named counters.</summary>
Public Class ContactTests
    ''' <summary>
    ''' One connection per test instance. It is opened in the constructor and passed to most add,
    ''' find and update calls.
    ''' </summary>
    Private ReadOnly mdb As New GBasic.GMDB

    Public Sub New()
        Library.Start()
        Assert.True(GGDta.ConnectDB(mdb))
    End Sub

    ''' <summary>
    ''' The DTA id is built from the contact id, so "P1" gives "DTA-P1", which GetContactWithDtaId
    ''' looks up later.
    ''' </summary>
    Private Shared Function Person(company As String, id As String) As GB2CContact
        Return New GB2CContact With {.CompanyCode = S(company), .ContactID = S(id), .FirstName = S("Anna"),
            .LastName = S("Muster"), .ClientCode = S("CL1"), .Gender = GDeclaration.EGender.EFemale,
            .BirthDate = New GBasic.GBDate(#3/4/1980#), .DTAContactID = S("DTA-" & id), .EMail = S("a@b.ch")}
    End Function

    ''' <summary>
    ''' Firms are always in company C1 with contract customer C1/K1; the update test checks that K1
    ''' survives UpdateContactData.
    ''' </summary>
    Private Shared Function Firm(id As String) As GB2BContact
        Return New GB2BContact With {.CompanyCode = S("C1"), .ContactID = S(id), .Name = S("Firm"),
            .Iban = S("CH00"), .ContractCustomer_CompanyCode = S("C1"), .ContractCustomer_Code = S("K1")}
    End Function

    Private Shared Function Group(id As String) As GGroupContact
        Return New GGroupContact With {.CompanyCode = S("C1"), .ContactID = S(id), .Name = S("Club"),
            .Description = S("d"), .DTAContactID = S("DTA-" & id)}
    End Function

    ''' <summary>
    ''' Reads without a connection argument and asserts the runtime type, so a contact stored as
    ''' another kind fails the test.
    ''' </summary>
    Private Shared Function Read(Of T As GContact)(id As String) As T
        Return Assert.IsType(Of T)(GContact.GetContact(S("C1"), S(id)))
    End Function

    <Fact>
    Public Sub Contacts_AreStoredAndReadBackOfTheirKind()
        Dim p = Person("C1", "P1")
        ' Photo and UpdateNeeded are set after the builder and are expected to be stored by
        ' AddNew.
        p.Photo = New Byte() {1, 2, 3}
        p.UpdateNeeded.Value = True
        Assert.True(p.AddNew(mdb, True))
        Assert.True(Firm("B1").AddNew(mdb, True))
        Assert.True(Group("G1").AddNew(mdb, False))

        ' GetContact returns the kind that was stored, so the person comes back as GB2CContact.
        Dim readP = Assert.IsType(Of GB2CContact)(GContact.GetContact(S("C1"), S("P1"), mdb))
        Assert.Equal("Muster", readP.LastName.Value)
        Assert.Equal("a@b.ch", readP.EMail.Value)
        Assert.Equal(GDeclaration.EGender.EFemale, readP.Gender)
        Assert.Equal(#3/4/1980#, readP.BirthDate.Value)
        Assert.True(readP.UpdateNeeded.Value)
        Assert.Equal(New Byte() {1, 2, 3}, readP.Photo)
        Assert.Equal("K1", Read(Of GB2BContact)("B1").ContractCustomer_Code.Value)
        ' The group is found by its DTA id, and its own contact id comes back.
        Dim g = Assert.IsType(Of GGroupContact)(GContact.GetContactWithDtaId(S("C1"), S("DTA-G1")))
        Assert.Equal("G1", g.ContactID.Value)
        Assert.Equal("Club", g.Name.Value)
        ' Unknown ids give Nothing from both lookups.
        Assert.Null(GContact.GetContact(S("C1"), S("P9")))
        Assert.Null(GContact.GetContactWithDtaId(S("C1"), S("DTA-P9")))
    End Sub

    <Fact>
    Public Sub AddNew_FailedDetailInsert_RollsBackTheContactRow()
        ' Only a bare B2C_Contact row exists for C1/P1, so the person insert inside AddNew fails.
        Assert.True(mdb.ExecuteQuery("INSERT INTO B2C_Contact (CompanyCode, ContactID) VALUES ('C1', 'P1')"))
        Assert.False(Person("C1", "P1").AddNew(mdb, True))
        ' On failure, LastError.Info names the company and the contact id separated by a space.
        Assert.Equal("C1 P1", LastError.Info)
        ' No contact is found afterwards, so the contact row AddNew wrote was not left behind.
        Assert.Null(GContact.GetContact(S("C1"), S("P1")))
    End Sub

    <Fact>
    Public Sub Update_WritesEachKind_UpdateContactDataKeepsTheClientCodes()
        Dim p = Person("C1", "P1")
        Dim f = Firm("B1")
        Dim g = Group("G1")
        Dim neighbour = Person("C1", "P2")
        neighbour.Phone.Value = "099"
        ' And, not AndAlso: all four AddNew calls run even if one returns False, and all must
        ' succeed.
        Assert.True(p.AddNew(mdb, True) And f.AddNew(mdb, True) And g.AddNew(mdb, True) And neighbour.AddNew(mdb, True))

        p.LastName.Value = "Neu"
        p.Phone.Value = "031"
        p.ClientCode.Value = "CL2"
        p.Photo = New Byte() {9}
        ' UpdateContactData writes name, phone and photo but keeps the stored client code CL1; the
        ' later Update writes CL2.
        Assert.True(p.UpdateContactData(mdb, True))
        Dim readP = Read(Of GB2CContact)("P1")
        Assert.Equal("Neu", readP.LastName.Value)
        Assert.Equal("031", readP.Phone.Value)
        Assert.Equal("CL1", readP.ClientCode.Value)
        Assert.Equal(New Byte() {9}, readP.Photo)
        Assert.True(p.Update(True))
        Assert.Equal("CL2", Read(Of GB2CContact)("P1").ClientCode.Value)
        ' The neighbour's phone 099 is unchanged, so only P1's row was written.
        Assert.Equal("099", Read(Of GB2CContact)("P2").Phone.Value)

        f.Name.Value = "Firm AG"
        f.ContractCustomer_Code.Value = "K2"
        ' The firm update runs in an explicit transaction that EndTransaction(True) commits.
        Assert.True(mdb.BeginTransaction())
        Assert.True(f.UpdateContactData(mdb, True))
        Assert.True(mdb.EndTransaction(True))
        Assert.Equal("Firm AG", Read(Of GB2BContact)("B1").Name.Value)
        Assert.Equal("K1", Read(Of GB2BContact)("B1").ContractCustomer_Code.Value)
        ' Update writes the contract customer code K2 that UpdateContactData left at K1.
        Assert.True(f.Update(mdb, False))
        Assert.Equal("K2", Read(Of GB2BContact)("B1").ContractCustomer_Code.Value)

        g.Name.Value = "Verein"
        g.Fax.Value = "032"
        Assert.True(mdb.BeginTransaction())
        Assert.True(g.Update(mdb, True))
        ' Ending with False discards the group update. The call itself returns False here, and the
        ' stored name stays "Club".
        Assert.False(mdb.EndTransaction(False))
        Assert.Equal("Club", Read(Of GGroupContact)("G1").Name.Value)
        Assert.True(g.UpdateContactData(mdb, False))
        ' Outside a transaction, UpdateContactData followed by Update persists both the new name
        ' and the fax.
        Assert.True(g.Update(True))
        Assert.Equal("Verein", Read(Of GGroupContact)("G1").Name.Value)
        Assert.Equal("032", Read(Of GGroupContact)("G1").Fax.Value)
    End Sub

    <Fact>
    Public Sub Delete_EachKind_RemovesTheContactAndItsAttributes()
        Dim p = Person("C1", "P1")
        Dim f = Firm("B1")
        Dim g = Group("G1")
        Assert.True(p.AddNew(mdb, True) And f.AddNew(mdb, True) And g.AddNew(mdb, True))
        ' An attribute is added first so the test can check that Delete removes attributes too.
        Assert.True(p.AddNewAttribute(New GContactAttribute With {.AKey = S("K"), .StringValue = S("v")}, mdb, True))
        Assert.True(p.Delete(True))
        Assert.True(f.Delete(False))
        Assert.True(g.Delete(True))
        For Each id In {"P1", "B1", "G1"}
            Assert.Null(GContact.GetContact(S("C1"), S(id)))
        Next
        Dim attributes As List(Of GContactAttribute) = Nothing
        ' GetAllAttributes still returns True for the deleted contact, with an empty list.
        Assert.True(p.GetAllAttributes(attributes))
        Assert.Empty(attributes)
    End Sub

    <Fact>
    Public Sub GetAllB2C_GivesTheCompanysPersonsOnly()
        Assert.True(Person("C1", "P1").AddNew(mdb, True))
        Assert.True(Person("C1", "P2").AddNew(mdb, True))
        Assert.True(Person("C2", "P3").AddNew(mdb, True))
        Assert.True(Firm("B1").AddNew(mdb, True))
        Dim all = GGDta.GetAllB2C(S("C1"))
        Assert.Equal({"P1", "P2"}, all.Select(Function(c) c.ContactID.Value).OrderBy(Function(id) id))
        Assert.Equal("Muster", all(0).LastName.Value)
        Assert.Empty(GGDta.GetAllB2C(S("C9")))
    End Sub

    <Fact>
    Public Sub GetLastContactID_HighestNumberOfTheDesk_ZeroWithout()
        ' The first two digits of an id match the desk argument. For desk "01" in C1 the highest
        ' is 12, from "0100012"; C2's "0100500" is ignored, and desk "03" has none, which gives 0.
        For Each id In {"0100007", "0100012", "0200099"}
            Assert.True(Person("C1", id).AddNew(mdb, True))
        Next
        Assert.True(Person("C2", "0100500").AddNew(mdb, True))
        Assert.Equal(12L, GGDta.GetLastContactID(S("C1"), S("01"), mdb))
        Assert.Equal(0L, GGDta.GetLastContactID(S("C1"), S("03"), mdb))
    End Sub

    <Fact>
    Public Sub Addresses_AddedListedByPositionFoundAndDeleted()
        Dim p = Person("C1", "P1")
        Assert.True(p.AddNew(mdb, True))
        ' Addresses are added out of position order (2, then 1, then 3), the third through
        ' GAddress.AddNew with its contact keys set.
        Dim second As New GAddress With {.Position = 2, .City = S("Bern")}
        Assert.True(p.AddNewAddress(second, mdb, True))
        Assert.True(p.AddNewAddress(New GAddress With {.Position = 1, .City = S("Genf")}, mdb, False))
        Dim third As New GAddress With {.Contact_CompanyCode = S("C1"), .Contact_ContactID = S("P1"), .Position = 3, .City = S("Chur")}
        Assert.True(third.AddNew(mdb, True))

        Dim all As New GCollectionGAddress
        Assert.True(p.GetAllAddresses(all))
        ' Addresses are listed by Position ascending, not by insertion order.
        Assert.Equal({"Genf", "Bern", "Chur"}, all.Select(Function(a) a.City.Value))
        Dim last As GAddress = Nothing
        ' FindLastAddress gives the highest position, here Chur at 3.
        Assert.True(p.FindLastAddress(last))
        Assert.Equal("Chur", last.City.Value)
        Dim found As New GAddress
        ' AddNewAddress filled second.InternalRef, which together with company and contact id is
        ' the key for Find.
        Assert.True(found.Find(S("C1"), S("P1"), second.InternalRef))
        Assert.Equal("Bern", found.City.Value)
        Assert.Equal(2, found.Position)

        Assert.True(found.Delete(True))
        Assert.False(found.Find(S("C1"), S("P1"), second.InternalRef))
        all = New GCollectionGAddress
        Assert.True(p.GetAllAddresses(all))
        Assert.Equal({"Genf", "Chur"}, all.Select(Function(a) a.City.Value))
        Assert.True(p.DeleteAllAddresses(mdb, True))
        ' With no addresses left, FindLastAddress returns False.
        Assert.False(p.FindLastAddress(last))
    End Sub

    <Fact>
    Public Sub Attributes_AddedListedFoundAndDeleted_ExistingKeySucceeds()
        Dim p = Person("C1", "P1")
        Assert.True(p.AddNew(mdb, True))
        Assert.True(p.AddNewAttribute(New GContactAttribute With {.AKey = S(GContactAttribute.G7CRMCODE), .StringValue = S("crm")}, mdb, True))
        Dim ext As New GContactAttribute(p, S(GContactAttribute.EXTERNALREF), S("ext"))
        Assert.True(ext.AddNew(True))
        ' Adding the same key again, this time on mdb, also returns True.
        Assert.True(ext.AddNew(mdb, True))
        ' An attribute with no contact set fails.
        Assert.False(New GContactAttribute With {.AKey = S("K")}.AddNew(False))

        Dim attributes As List(Of GContactAttribute) = Nothing
        Assert.True(p.GetAllAttributes(attributes))
        ' Only two values come back, so the repeated add did not create a second row.
        Assert.Equal({"crm", "ext"}, attributes.Select(Function(a) a.StringValue.Value).OrderBy(Function(v) v))
        Dim found As New GContactAttribute
        Assert.True(found.Find(p, S(GContactAttribute.EXTERNALREF)))
        Assert.Equal("ext", found.StringValue.Value)
        ' An unknown key gives False.
        Assert.False(New GContactAttribute().Find(p, S("NOKEY")))

        Assert.True(p.DeleteAllAttributes(mdb, True))
        Assert.True(p.GetAllAttributes(attributes))
        Assert.Empty(attributes)
    End Sub

    <Fact>
    Public Sub Counter_AddedFoundUpdated_UnknownKeyFails()
        ' Both counters start at 5.
        Assert.True(New GCounter("tickets", 5).AddNew(mdb, True))
        Assert.True(New GCounter("orders", 5).AddNew(mdb, True))
        Dim counter As New GCounter
        Assert.True(counter.Find(S("tickets"), mdb))
        Assert.Equal(5, counter.CValue)
        counter.CValue += 1
        ' The increment is made in memory and Update stores it: tickets reads back as 6, while
        ' orders stays at 5.
        Assert.True(counter.Update(mdb, True))
        Dim again As New GCounter
        Assert.True(again.Find(S("tickets"), mdb))
        Assert.Equal(6, again.CValue)
        Assert.True(again.Find(S("orders"), mdb))
        Assert.Equal(5, again.CValue)
        Assert.False(again.Find(S("none"), mdb))
        ' A failed Find leaves the searched key in LastError.Info.
        Assert.Equal("none", LastError.Info)
    End Sub
End Class
