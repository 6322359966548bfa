' Reads, inserts, updates and deletes contacts whose data is split across a shared Contact table
' and one subtype table per kind (B2B_Contact, B2C_Contact, Group_Contact), keyed by CompanyCode
' plus ContactID. The ContactType column of Contact says which subtype table holds the rest.
' Writers build SQL text from the contact's fields after clipping string lengths through the
' TruncateFields overloads. When the caller passes GCommit True, the shared row and the subtype
' row are written inside one transaction; nested calls pass False so they join that outer
' transaction. Readers query Contact first, create the matching subtype object from ContactType,
' fill it through a Find method and then copy in the shared columns. Most methods report failure
' by returning False or Nothing and by recording class, method and key values in GGlobal.Error.
Imports GBasic

Friend Class GMContact

    ''' <summary>
    ''' Inserts the shared Contact row and then the subtype row for the runtime type of Contact. It
    ''' returns True only when both inserts succeed, and also the transaction start when GCommit is
    ''' True. With GCommit False no transaction is opened here, so the caller must own one for both
    ''' inserts to be undone together.
    ''' </summary>
    Public Function AddNewContact(ByVal Contact As GContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim ContactType As GContact.ContactTypeEnum
        Dim bOk As Boolean = True
        ' The runtime type decides both the ContactType number written to the Contact row and
        ' which subtype insert runs below. A contact of none of the three types leaves ContactType
        ' at the enum's default value.
        If TypeOf Contact Is GB2BContact Then
            ContactType = GContact.ContactTypeEnum.B2BContact
        ElseIf TypeOf Contact Is GB2CContact Then
            ContactType = GContact.ContactTypeEnum.B2CContact
        ElseIf TypeOf Contact Is GGroupContact Then
            ContactType = GContact.ContactTypeEnum.GroupContact
        End If
        With Contact
            ' Contact is declared as GContact, so overload resolution picks
            ' TruncateFields(GContact) and clips only the shared fields here. The subtype fields
            ' are clipped later by the subtype insert method.
            Call TruncateFields(Contact)
            sql = "INSERT INTO Contact (CompanyCode, ContactID, Abbreviation, Salutation"
            sql = sql & ", Phone, MobilePhone, Fax, EMail, Website, UpdateNeeded, DTAContactID, ContactType)"
            sql = sql & " VALUES (" & .CompanyCode.VBtoSQL
            sql = sql & "," & .ContactID.VBtoSQL
            sql = sql & "," & .Abbreviation.VBtoSQL
            sql = sql & "," & .Salutation.VBtoSQL
            sql = sql & "," & .Phone.VBtoSQL
            sql = sql & "," & .MobilePhone.VBtoSQL
            sql = sql & "," & .Fax.VBtoSQL
            sql = sql & "," & .EMail.VBtoSQL
            sql = sql & "," & .Website.VBtoSQL
            sql = sql & "," & .UpdateNeeded.VBtoSQL(mdb.BaseType)
            sql = sql & "," & .DTAContactID.VBtoSQL
            ' The enum is concatenated as its numeric value, which GetContact and
            ' GetContactWithDtaId later cast back to choose the subtype.
            sql = sql & "," & ContactType
            sql = sql & ")"
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If bOk Then
            ' Contact is passed to parameters typed as the subclass; the TypeOf checks above make
            ' the runtime conversion match the branch taken. False is passed so the subtype insert
            ' runs inside this method's transaction rather than opening its own.
            Select Case ContactType
                Case GContact.ContactTypeEnum.B2BContact
                    bOk = AddNewB2BContact(Contact, mdb, False)
                Case GContact.ContactTypeEnum.B2CContact
                    bOk = AddNewB2CContact(Contact, mdb, False)
                Case GContact.ContactTypeEnum.GroupContact
                    bOk = AddNewGroupContact(Contact, mdb, False)
                Case Else
                    bOk = False
            End Select
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            ' When a subtype insert failed, it has already filled GGlobal.Error, and these
            ' assignments overwrite it. For example, after a failed B2B insert, Method reads
            ' AddNewContact rather than AddNewB2BContact, while Info still carries the same
            ' company code and contact ID.
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        AddNewContact = bOk
    End Function

    ''' <summary>
    ''' Inserts the B2C_Contact row and, when a non-empty photo is present, stores it with a
    ''' separate blob update keyed by ContactID and CompanyCode. The shown caller, AddNewContact,
    ''' passes GCommit False, so the transaction branch here does not run on that path.
    ''' </summary>
    Private Function AddNewB2CContact(ByVal Contact As GB2CContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            ' Contact is typed GB2CContact, so the more specific overload
            ' TruncateFields(GB2CContact) is chosen; it clips the B2C name fields, Title and
            ' Nationality, and passes BirthDate to TruncateDate.
            Call TruncateFields(Contact)
            sql = "INSERT INTO B2C_Contact (CompanyCode, ContactID, Title, FirstName, MiddleName, LastName"
            sql = sql & ",AdditionalFirstName"
            sql = sql & ",AdditionalLastName"
            sql = sql & ",Gender, BirthDate, Nationality, AcceptsMailing, ClientCode)"
            sql = sql & " VALUES (" & .CompanyCode.VBtoSQL
            sql = sql & "," & .ContactID.VBtoSQL
            sql = sql & "," & .Title.VBtoSQL
            sql = sql & "," & .FirstName.VBtoSQL
            sql = sql & "," & .MiddleName.VBtoSQL
            sql = sql & "," & .LastName.VBtoSQL
            sql = sql & "," & .AdditionalFirstName.VBtoSQL
            sql = sql & "," & .AdditionalLastName.VBtoSQL
            ' Gender is an enum and is written as its number. FindB2CContact and FillB2CContact
            ' cast it back, mapping NULL to ENone.
            sql = sql & "," & .Gender
            sql = sql & "," & .BirthDate.DateVBtoSQL(mdb.BaseType)
            sql = sql & "," & .Nationality.VBtoSQL
            sql = sql & "," & .AcceptsMailing.VBtoSQL(mdb.BaseType)
            sql = sql & "," & .ClientCode.VBtoSQL
            sql = sql & ")"
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        ' The photo is written only after the row exists, because UpdateBlob addresses an existing
        ' row through the WHERE text. The length check is nested rather than joined with And,
        ' since VB's And evaluates both sides and Photo.Length would fail on Nothing.
        If bOk And Not Contact.Photo Is Nothing Then
            If Contact.Photo.Length > 0 Then
                ' VBtoSQLEgal is appended directly after the column name with no operator written
                ' here, so it supplies the comparison as well as the value.
                Dim where As String = " WHERE ContactID" & Contact.ContactID.VBtoSQLEgal()
                where = where & " AND CompanyCode" & Contact.CompanyCode.VBtoSQLEgal()
                bOk = mdb.UpdateBlob("B2C_Contact", "Photo", where, Contact.Photo)
            End If
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        AddNewB2CContact = bOk
    End Function

    ''' <summary>
    ''' Inserts the B2B_Contact row from the B2B fields. ContractCustomer_CompanyCode and
    ''' ContractCustomer_Code are written as they are, because the GB2BContact overload of
    ''' TruncateFields does not touch them.
    ''' </summary>
    Private Function AddNewB2BContact(ByVal Contact As GB2BContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            Call TruncateFields(Contact)
            sql = "INSERT INTO B2B_Contact (CompanyCode, ContactID, Name, Description, AdditionalName, Iban, Unique_Id"
            sql = sql & ", ContractCustomer_CompanyCode,ContractCustomer_Code)"
            sql = sql & " VALUES (" & .CompanyCode.VBtoSQL
            sql = sql & "," & .ContactID.VBtoSQL
            sql = sql & "," & .Name.VBtoSQL
            sql = sql & "," & .Description.VBtoSQL
            sql = sql & "," & .AdditionalName.VBtoSQL
            sql = sql & "," & .Iban.VBtoSQL
            sql = sql & "," & .Unique_Id.VBtoSQL
            sql = sql & "," & .ContractCustomer_CompanyCode.VBtoSQL
            sql = sql & "," & .ContractCustomer_Code.VBtoSQL
            sql = sql & ")"
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        AddNewB2BContact = bOk
    End Function

    ''' <summary>
    ''' Inserts the Group_Contact row, which holds only Name and Description besides the key; those
    ''' two are clipped to 64 and 256 before the statement is built.
    ''' </summary>
    Private Function AddNewGroupContact(ByVal Contact As GGroupContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            Call TruncateFields(Contact)
            sql = "INSERT INTO Group_Contact (CompanyCode, ContactID, Name, Description)"
            sql = sql & " VALUES (" & .CompanyCode.VBtoSQL
            sql = sql & "," & .ContactID.VBtoSQL
            sql = sql & "," & .Name.VBtoSQL
            sql = sql & "," & .Description.VBtoSQL
            sql = sql & ")"
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        AddNewGroupContact = bOk
    End Function

    ''' <summary>
    ''' Returns the numeric part of the highest ContactID for a company whose first two characters
    ''' equal CashDeskCode. For example, if the greatest matching ID is 0700125, Mid from position 3
    ''' yields 00125 and CLng gives 125. The result is 0 when the query fails or no ID carries that
    ''' prefix, since MAX then yields NULL.
    ''' </summary>
    Public Function GetLastContactID(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByVal mdb As GMDB) As Long
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim PID As Long
        PID = 0
        sql = "SELECT MAX(ContactID) AS PID"
        sql = sql & " FROM Contact"
        sql = sql & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal()
        ' CashDeskCode can only match if it is exactly two characters long, because it is compared
        ' with LEFT(ContactID,2).
        sql = sql & " AND LEFT(ContactID,2)" & CashDeskCode.VBtoSQLEgal()
        If mdb.ExecuteQueryWithResultNoNbr(sql, rs) Then
            ' Mid starts at position 3 to drop the two-character prefix that the WHERE clause
            ' matched; the remaining text must be numeric for CLng to succeed.
            If Not IsDBNull(rs.rdoColumns("PID").Value) Then PID = CLng(Mid(rs.rdoColumns("PID").Value, 3))
        End If
        ' rs is closed whether or not a row came back; it is still Nothing only if the query call
        ' never assigned it.
        If Not rs Is Nothing Then rs.Close()
        GetLastContactID = PID
    End Function

    ''' <summary>
    ''' Removes a contact from ContactAttribute, from every subtype table and finally from Contact,
    ''' without reading ContactType first, so whichever subtype row exists is removed. It always
    ''' works on GGlobal.MDB rather than a passed connection, so with GCommit False any enclosing
    ''' transaction must be open on that object.
    ''' </summary>
    Public Function DeleteContact(ByVal CompanyCode As GBString, ByVal ContactID As GBString, ByVal GCommit As Boolean) As Boolean
        Dim sqlQuery As String
        Dim ok As Boolean = True
        If GCommit Then
            ok = GGlobal.MDB.BeginTransaction
        End If
        ' Each delete runs only when all earlier steps succeeded. The first failure skips the
        ' rest, and with GCommit the transaction is then ended with False.
        If ok Then
            sqlQuery = "DELETE FROM ContactAttribute"
            sqlQuery = sqlQuery & " WHERE Contact_ContactID" & ContactID.VBtoSQLEgal
            sqlQuery = sqlQuery & " AND Contact_CompanyCode" & CompanyCode.VBtoSQLEgal
            ok = GGlobal.MDB.ExecuteQuery(sqlQuery)
        End If
        If ok Then
            sqlQuery = "DELETE FROM Group_Contact"
            sqlQuery = sqlQuery & " WHERE ContactID" & ContactID.VBtoSQLEgal
            sqlQuery = sqlQuery & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
            ok = GGlobal.MDB.ExecuteQuery(sqlQuery)
        End If
        If ok Then
            sqlQuery = "DELETE FROM B2C_Contact"
            sqlQuery = sqlQuery & " WHERE ContactID" & ContactID.VBtoSQLEgal
            sqlQuery = sqlQuery & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
            ok = GGlobal.MDB.ExecuteQuery(sqlQuery)
        End If
        If ok Then
            sqlQuery = "DELETE FROM B2B_Contact"
            sqlQuery = sqlQuery & " WHERE ContactID" & ContactID.VBtoSQLEgal
            sqlQuery = sqlQuery & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
            ok = GGlobal.MDB.ExecuteQuery(sqlQuery)
        End If
        If ok Then
            ' The shared Contact row is deleted last, after the rows in the other tables keyed on
            ' the same ContactID and CompanyCode.
            sqlQuery = "DELETE FROM Contact"
            sqlQuery = sqlQuery & " WHERE ContactID" & ContactID.VBtoSQLEgal
            sqlQuery = sqlQuery & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
            ok = GGlobal.MDB.ExecuteQuery(sqlQuery)
        End If
        If GCommit Then
            GGlobal.MDB.EndTransaction(ok)
        End If
        If Not ok Then
            'Evtl. Fehlerbehandlung durchführen
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContactID.Value
        End If
        DeleteContact = ok
    End Function

    ''' <summary>
    ''' Finds a contact by its DTAContactID within a company, then loads it as GetContact does,
    ''' using the ContactID read from that row. If several Contact rows share the DTAContactID, only
    ''' the first row returned is used. Returns Nothing when no row matches, the query fails, or
    ''' ContactType holds a value outside the three known kinds.
    ''' </summary>
    Public Function GetContactWithDtaId(ByVal companyCode As GBString, ByVal dtaContactId As GBString, ByVal mdb As GMDB) As GContact
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim Result As Boolean
        Dim ContactID As GBString
        Dim Contact As GContact
        Dim ret As GContact
        sql = "SELECT CompanyCode, ContactID, Abbreviation, Salutation, Phone, MobilePhone,"
        sql = sql & "Fax, EMail, Website, UpdateNeeded, DTAContactID, ContactType"
        sql = sql & " FROM Contact"
        sql = sql & " WHERE DTAContactID" & dtaContactId.VBtoSQLEgal
        sql = sql & " AND CompanyCode" & companyCode.VBtoSQLEgal
        Result = mdb.ExecuteQueryWithResultNoNbr(sql, rs)
        ' AndAlso keeps rs.EOF from being read when the query failed or left rs as Nothing. An
        ' empty result is handled the same way as a failed query.
        Result = Result AndAlso Not rs Is Nothing AndAlso Not rs.EOF
        If Not Result Then
            'Evtl. Fehlerbehandlung durchführen
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = companyCode.Value & " " & dtaContactId.Value
            ret = Nothing
            If Not rs Is Nothing Then rs.Close()
        Else
            ' The subtype lookup needs the real ContactID, which the caller does not supply here,
            ' so it is taken from the row just read.
            ContactID = New GBString(GBString.ConvertFromSQL(rs.rdoColumns("ContactID").Value))
            ' The numeric ContactType written by AddNewContact is cast back to the enum to choose
            ' which subtype object to create and fill.
            Select Case CType(rs.rdoColumns("ContactType").Value, GContact.ContactTypeEnum)
                Case GContact.ContactTypeEnum.B2BContact
                    Contact = New GB2BContact()
                    Result = FindB2BContact(companyCode, ContactID, mdb, CType(Contact, GB2BContact))
                Case GContact.ContactTypeEnum.B2CContact
                    Contact = New GB2CContact()
                    Result = FindB2CContact(companyCode, ContactID, mdb, CType(Contact, GB2CContact))
                Case GContact.ContactTypeEnum.GroupContact
                    Contact = New GGroupContact()
                    Result = FindGroupContact(companyCode, ContactID, mdb, CType(Contact, GGroupContact))
                Case Else
                    ret = Nothing
                    Exit Function
            End Select
            ' The shared columns are copied after the subtype lookup and only when it found its
            ' row. CompanyCode and ContactID therefore end up as stored in Contact.
            If Result Then
                Contact.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
                Contact.ContactID.SQLToVB(rs.rdoColumns("ContactID").Value)
                Contact.Abbreviation.SQLToVB(rs.rdoColumns("Abbreviation").Value)
                Contact.DTAContactID.SQLToVB(rs.rdoColumns("DTAContactID").Value)
                Contact.Salutation.SQLToVB(rs.rdoColumns("Salutation").Value)
                Contact.Phone.SQLToVB(rs.rdoColumns("Phone").Value)
                Contact.MobilePhone.SQLToVB(rs.rdoColumns("MobilePhone").Value)
                Contact.Fax.SQLToVB(rs.rdoColumns("Fax").Value)
                Contact.EMail.SQLToVB(rs.rdoColumns("EMail").Value)
                Contact.Website.SQLToVB(rs.rdoColumns("Website").Value)
                Contact.UpdateNeeded.SQLToVB(rs.rdoColumns("UpdateNeeded").Value, mdb.BaseType)
            End If
            rs.Close()
            ret = Contact
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Loads one contact by company and ContactID. The Contact row supplies ContactType, the
    ''' matching Find method fills a new subtype object, and the shared columns are then copied into
    ''' it. Returns Nothing when the Contact row is missing or ContactType is not one of the three
    ''' kinds.
    ''' </summary>
    Public Function GetContact(ByVal CompanyCode As GBString, ByVal ContactID As GBString, ByVal mdb As GMDB) As GContact
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim Result As Boolean
        Dim Contact As GContact
        Dim ret As GContact
        sql = "SELECT CompanyCode, ContactID, Abbreviation, Salutation"
        sql = sql & ", Phone, MobilePhone,Fax, EMail, Website, UpdateNeeded, DTAContactID, ContactType"
        sql = sql & " FROM Contact"
        sql = sql & " WHERE ContactID" & ContactID.VBtoSQLEgal
        sql = sql & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
        Result = mdb.ExecuteQueryWithResultNoNbr(sql, rs)
        Result = Result AndAlso Not rs Is Nothing AndAlso Not rs.EOF
        If Not Result Then
            'Evtl. Fehlerbehandlung durchführen
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContactID.Value
            ret = Nothing
            If Not rs Is Nothing Then rs.Close()
        Else
            ' Unlike GetContactWithDtaId, the ContactID passed in is reused directly for the
            ' subtype query.
            Select Case CType(rs.rdoColumns("ContactType").Value, GContact.ContactTypeEnum)
                Case GContact.ContactTypeEnum.B2BContact
                    Contact = New GB2BContact()
                    Result = FindB2BContact(CompanyCode, ContactID, mdb, CType(Contact, GB2BContact))
                Case GContact.ContactTypeEnum.B2CContact
                    Contact = New GB2CContact()
                    Result = FindB2CContact(CompanyCode, ContactID, mdb, CType(Contact, GB2CContact))
                Case GContact.ContactTypeEnum.GroupContact
                    Contact = New GGroupContact()
                    Result = FindGroupContact(CompanyCode, ContactID, mdb, CType(Contact, GGroupContact))
                Case Else
                    ret = Nothing
                    Exit Function
            End Select
            If Result Then
                Contact.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
                Contact.ContactID.SQLToVB(rs.rdoColumns("ContactID").Value)
                Contact.Abbreviation.SQLToVB(rs.rdoColumns("Abbreviation").Value)
                Contact.DTAContactID.SQLToVB(rs.rdoColumns("DTAContactID").Value)
                Contact.Salutation.SQLToVB(rs.rdoColumns("Salutation").Value)
                Contact.Phone.SQLToVB(rs.rdoColumns("Phone").Value)
                Contact.MobilePhone.SQLToVB(rs.rdoColumns("MobilePhone").Value)
                Contact.Fax.SQLToVB(rs.rdoColumns("Fax").Value)
                Contact.EMail.SQLToVB(rs.rdoColumns("EMail").Value)
                Contact.Website.SQLToVB(rs.rdoColumns("Website").Value)
                Contact.UpdateNeeded.SQLToVB(rs.rdoColumns("UpdateNeeded").Value, mdb.BaseType)
            End If
            rs.Close()
            ret = Contact
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns every B2C contact of a company by joining Contact and B2C_Contact on both key
    ''' columns and keeping rows whose ContactType is B2CContact. The result is Nothing when the
    ''' query fails and an empty list when no rows match. Photo is not selected, so contacts
    ''' returned here are not given a photo by this query.
    ''' </summary>
    Friend Function GetAllB2CContact(ByVal companyCode As GBString) As List(Of GB2CContact)
        Dim ret As List(Of GB2CContact)
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        ret = Nothing
        sql = "SELECT C.CompanyCode, C.ContactID, C.Abbreviation, C.Salutation, C.Phone, C.MobilePhone"
        sql = sql & ",C.Fax, C.EMail, C.Website, C.UpdateNeeded, C.DTAContactID, B.Title, B.FirstName"
        sql = sql & ", B.MiddleName, B.LastName, B.AdditionalFirstName, B.AdditionalLastName, B.Gender, B.BirthDate"
        sql = sql & ", B.Nationality, B.AcceptsMailing, B.ClientCode"
        sql = sql & " FROM Contact AS C, B2C_Contact AS B"
        sql = sql & " WHERE C.ContactID = B.ContactID AND C.CompanyCode = B.CompanyCode AND C.ContactType=" & GContact.ContactTypeEnum.B2CContact
        sql = sql & " AND C.CompanyCode" & companyCode.VBtoSQLEgal
        ' Runs on GGlobal.MDB, whose BaseType FillB2CContact also uses when converting
        ' UpdateNeeded and AcceptsMailing.
        If GGlobal.MDB.ExecuteQueryWithResultNoNbr(sql, rs) Then
            ret = New List(Of GB2CContact)
            Do Until rs.EOF
                Dim contact As New GB2CContact()
                FillB2CContact(rs, contact)
                ret.Add(contact)
                rs.MoveNext()
            Loop
            rs.Close()
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Copies one result row that holds both Contact and B2C_Contact columns into Contact. The row
    ''' must contain every column named here, as the SELECT in GetAllB2CContact does. A NULL Gender
    ''' becomes ENone; other values are cast straight to the enum.
    ''' </summary>
    Private Sub FillB2CContact(ByVal result As GMDBResultSet, ByRef Contact As GB2CContact)

        Contact.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
        Contact.ContactID.SQLToVB(result.rdoColumns("ContactID").Value)
        Contact.Abbreviation.SQLToVB(result.rdoColumns("Abbreviation").Value)
        Contact.DTAContactID.SQLToVB(result.rdoColumns("DTAContactID").Value)
        Contact.Salutation.SQLToVB(result.rdoColumns("Salutation").Value)
        Contact.Phone.SQLToVB(result.rdoColumns("Phone").Value)
        Contact.MobilePhone.SQLToVB(result.rdoColumns("MobilePhone").Value)
        Contact.Fax.SQLToVB(result.rdoColumns("Fax").Value)
        Contact.EMail.SQLToVB(result.rdoColumns("EMail").Value)
        Contact.Website.SQLToVB(result.rdoColumns("Website").Value)
        Contact.UpdateNeeded.SQLToVB(result.rdoColumns("UpdateNeeded").Value, GGlobal.MDB.BaseType)
        Contact.Title.SQLToVB(result.rdoColumns("Title").Value)
        Contact.FirstName.SQLToVB(result.rdoColumns("FirstName").Value)
        Contact.MiddleName.SQLToVB(result.rdoColumns("MiddleName").Value)
        Contact.LastName.SQLToVB(result.rdoColumns("LastName").Value)
        Contact.AdditionalFirstName.SQLToVB(result.rdoColumns("AdditionalFirstName").Value)
        Contact.AdditionalLastName.SQLToVB(result.rdoColumns("AdditionalLastName").Value)
        If IsDBNull(result.rdoColumns("Gender").Value) Then
            Contact.Gender = GDeclaration.EGender.ENone
        Else
            Contact.Gender = CType(result.rdoColumns("Gender").Value, GDeclaration.EGender)
        End If
        Contact.BirthDate.SQLToVB(result.rdoColumns("BirthDate").Value)
        Contact.Nationality.SQLToVB(result.rdoColumns("Nationality").Value)
        Contact.AcceptsMailing.SQLToVB(result.rdoColumns("AcceptsMailing").Value, GGlobal.MDB.BaseType)
        Contact.ClientCode.SQLToVB(result.rdoColumns("ClientCode").Value)
    End Sub

    ''' <summary>
    ''' Fills Contact from the B2C_Contact row for the key and returns True. When the query fails or
    ''' finds no row, it records the key in GGlobal.Error and returns False. The caller's object is
    ''' filled in place, which is how GetContact receives the subtype values.
    ''' </summary>
    Private Function FindB2CContact(ByVal CompanyCode As GBString, ByVal ContactID As GBString, ByVal mdb As GMDB, ByRef Contact As GB2CContact) As Boolean
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim ret As Boolean
        sql = "SELECT CompanyCode, ContactID, Title, FirstName, MiddleName, LastName,AdditionalFirstName, AdditionalLastName"
        sql = sql & ",Gender, BirthDate, Nationality, AcceptsMailing, ClientCode,Photo"
        sql = sql & " FROM B2C_Contact"
        sql = sql & " WHERE ContactID" & ContactID.VBtoSQLEgal
        sql = sql & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
        ret = mdb.ExecuteQueryWithResultNoNbr(sql, rs)
        ret = ret AndAlso Not rs Is Nothing AndAlso Not rs.EOF
        If Not ret Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContactID.Value
            FindB2CContact = False
            If Not rs Is Nothing Then rs.Close()
        Else
            'Daten setzen
            Contact.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
            Contact.ContactID.SQLToVB(rs.rdoColumns("ContactID").Value)
            Contact.Title.SQLToVB(rs.rdoColumns("Title").Value)
            Contact.FirstName.SQLToVB(rs.rdoColumns("FirstName").Value)
            Contact.MiddleName.SQLToVB(rs.rdoColumns("MiddleName").Value)
            Contact.LastName.SQLToVB(rs.rdoColumns("LastName").Value)
            Contact.AdditionalFirstName.SQLToVB(rs.rdoColumns("AdditionalFirstName").Value)
            Contact.AdditionalLastName.SQLToVB(rs.rdoColumns("AdditionalLastName").Value)
            If IsDBNull(rs.rdoColumns("Gender").Value) Then
                Contact.Gender = GDeclaration.EGender.ENone
            Else
                Contact.Gender = CType(rs.rdoColumns("Gender").Value, GDeclaration.EGender)
            End If
            Contact.BirthDate.SQLToVB(rs.rdoColumns("BirthDate").Value)
            Contact.Nationality.SQLToVB(rs.rdoColumns("Nationality").Value)
            Contact.AcceptsMailing.SQLToVB(rs.rdoColumns("AcceptsMailing").Value, mdb.BaseType)
            Contact.ClientCode.SQLToVB(rs.rdoColumns("ClientCode").Value)
            ' A NULL Photo column leaves the object's Photo as it was before this call.
            If Not IsDBNull(rs.rdoColumns("Photo").Value) Then
                Contact.Photo = CType(rs.rdoColumns("Photo").Value, Byte())
            End If
            rs.Close()
            ' ret is necessarily True in this branch, so the function returns True.
            FindB2CContact = ret
        End If
    End Function

    ''' <summary>
    ''' Same pattern as FindB2CContact, for B2B_Contact: it returns True with Contact filled, or
    ''' False with GGlobal.Error set when the query fails or returns no row.
    ''' </summary>
    Private Function FindB2BContact(ByVal CompanyCode As GBString, ByVal ContactID As GBString, ByVal mdb As GMDB, ByRef Contact As GB2BContact) As Boolean
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim ret As Boolean
        sql = "SELECT CompanyCode, ContactID, Name, Description, AdditionalName, Iban, Unique_Id"
        sql = sql & ", ContractCustomer_CompanyCode,ContractCustomer_Code"
        sql = sql & " FROM B2B_Contact"
        sql = sql & " WHERE ContactID" & ContactID.VBtoSQLEgal
        sql = sql & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
        ret = mdb.ExecuteQueryWithResultNoNbr(sql, rs)
        ret = ret AndAlso Not rs Is Nothing AndAlso Not rs.EOF
        If Not ret Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContactID.Value
            FindB2BContact = False
            If Not rs Is Nothing Then rs.Close()
        Else
            'Daten setzen
            Contact.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
            Contact.ContactID.SQLToVB(rs.rdoColumns("ContactID").Value)
            Contact.Name.SQLToVB(rs.rdoColumns("Name").Value)
            Contact.Description.SQLToVB(rs.rdoColumns("Description").Value)
            Contact.AdditionalName.SQLToVB(rs.rdoColumns("AdditionalName").Value)
            Contact.Iban.SQLToVB(rs.rdoColumns("Iban").Value)
            Contact.Unique_Id.SQLToVB(rs.rdoColumns("Unique_Id").Value)
            Contact.ContractCustomer_CompanyCode.SQLToVB(rs.rdoColumns("ContractCustomer_CompanyCode").Value)
            Contact.ContractCustomer_Code.SQLToVB(rs.rdoColumns("ContractCustomer_Code").Value)
            rs.Close()
            FindB2BContact = ret
        End If
    End Function

    ''' <summary>
    ''' Same pattern for Group_Contact: it fills only the key, Name and Description, and returns
    ''' False when no row is found.
    ''' </summary>
    Private Function FindGroupContact(ByVal CompanyCode As GBString, ByVal ContactID As GBString, ByVal mdb As GMDB, ByRef Contact As GGroupContact) As Boolean
        Dim sql As String
        Dim rs As GMDBResultSet = Nothing
        Dim ret As Boolean
        sql = "SELECT CompanyCode, ContactID, Name, Description"
        sql = sql & " FROM Group_Contact"
        sql = sql & " WHERE ContactID" & ContactID.VBtoSQLEgal
        sql = sql & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
        ret = mdb.ExecuteQueryWithResultNoNbr(sql, rs)
        ret = ret AndAlso Not rs Is Nothing AndAlso Not rs.EOF
        If Not ret Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContactID.Value
            FindGroupContact = False
            If Not rs Is Nothing Then rs.Close()
        Else
            'Daten setzen
            Contact.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
            Contact.ContactID.SQLToVB(rs.rdoColumns("ContactID").Value)
            Contact.Name.SQLToVB(rs.rdoColumns("Name").Value)
            Contact.Description.SQLToVB(rs.rdoColumns("Description").Value)
            rs.Close()
            FindGroupContact = ret
        End If
    End Function

    ''' <summary>
    ''' Rewrites the shared Contact columns except the key and ContactType, so none of the update
    ''' methods change a contact's kind. Each subtype update calls it with GCommit False, so it runs
    ''' inside that method's transaction.
    ''' </summary>
    Private Function UpdateContact(ByVal Contact As GContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            ' The parameter is a GContact, so only the shared fields are clipped here. The subtype
            ' update has already clipped its own fields before calling this method.
            Call TruncateFields(Contact)
            sql = "UPDATE Contact SET Abbreviation=" & .Abbreviation.VBtoSQL
            sql = sql & ", Salutation=" & .Salutation.VBtoSQL
            sql = sql & ", DTAContactID=" & .DTAContactID.VBtoSQL
            sql = sql & ", Phone=" & .Phone.VBtoSQL
            sql = sql & ", MobilePhone=" & .MobilePhone.VBtoSQL
            sql = sql & ", Fax=" & .Fax.VBtoSQL
            sql = sql & ", EMail=" & .EMail.VBtoSQL
            sql = sql & ", Website=" & .Website.VBtoSQL
            sql = sql & ", UpdateNeeded=" & .UpdateNeeded.VBtoSQL(mdb.BaseType)
            sql = sql & " WHERE ContactID" & .ContactID.VBtoSQLEgal
            sql = sql & " AND CompanyCode" & .CompanyCode.VBtoSQLEgal
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        UpdateContact = bOk
    End Function

    ''' <summary>
    ''' Updates the shared row through UpdateContact and then the B2C_Contact row, both in one
    ''' transaction when GCommit is True. The B2C statement is built before either write, after
    ''' TruncateFields has clipped the object's B2C values.
    ''' </summary>
    Public Function UpdateB2CContact(ByVal Contact As GB2CContact, ByVal UpdateClientCode As Boolean, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            Call TruncateFields(Contact)
            sql = "UPDATE B2C_Contact SET Title=" & .Title.VBtoSQL
            sql = sql & ", FirstName=" & .FirstName.VBtoSQL
            sql = sql & ", MiddleName=" & .MiddleName.VBtoSQL
            sql = sql & ", LastName=" & .LastName.VBtoSQL
            sql = sql & ", AdditionalFirstName=" & .AdditionalFirstName.VBtoSQL
            sql = sql & ", AdditionalLastName=" & .AdditionalLastName.VBtoSQL
            sql = sql & ", Gender=" & .Gender
            sql = sql & ", BirthDate=" & .BirthDate.DateVBtoSQL(mdb.BaseType)
            sql = sql & ", Nationality=" & .Nationality.VBtoSQL
            sql = sql & ", AcceptsMailing=" & .AcceptsMailing.VBtoSQL(mdb.BaseType)
            ' ClientCode is written only when UpdateClientCode is True; otherwise the stored value
            ' is left as it was.
            If UpdateClientCode Then
                sql = sql & ", ClientCode=" & Contact.ClientCode.VBtoSQL
            End If
            sql = sql & " WHERE ContactID" & .ContactID.VBtoSQLEgal
            sql = sql & " AND CompanyCode" & .CompanyCode.VBtoSQLEgal
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            ' The shared row is updated first; if that fails, the B2C statement and the photo
            ' update are skipped.
            bOk = UpdateContact(Contact, mdb, False)
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        ' A Nothing or empty Photo leaves the stored photo untouched, so this method never clears
        ' a photo.
        If bOk And Not Contact.Photo Is Nothing Then
            If Contact.Photo.Length > 0 Then
                Dim where As String = " WHERE ContactID" & Contact.ContactID.VBtoSQLEgal() & " AND CompanyCode" & Contact.CompanyCode.VBtoSQLEgal()
                bOk = mdb.UpdateBlob("B2C_Contact", "Photo", where, Contact.Photo)
            End If
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        UpdateB2CContact = bOk
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateB2CContact, for B2B_Contact. Here UpdateClientCode controls
    ''' the two ContractCustomer columns instead of ClientCode.
    ''' </summary>
    Public Function UpdateB2BContact(ByVal Contact As GB2BContact, ByVal UpdateClientCode As Boolean, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            Call TruncateFields(Contact)
            sql = "UPDATE B2B_Contact SET Name=" & .Name.VBtoSQL
            sql = sql & ", Description=" & .Description.VBtoSQL
            sql = sql & ", AdditionalName=" & .AdditionalName.VBtoSQL
            sql = sql & ", Iban=" & .Iban.VBtoSQL
            If UpdateClientCode Then
                sql = sql & ", ContractCustomer_CompanyCode=" & .ContractCustomer_CompanyCode.VBtoSQL
                sql = sql & ", ContractCustomer_Code=" & .ContractCustomer_Code.VBtoSQL
            End If
            ' The leading comma is right whether or not the ContractCustomer columns were added,
            ' since Iban is always set before this point.
            sql = sql & ",Unique_Id=" & .Unique_Id.VBtoSQL
            sql = sql & " WHERE ContactID" & .ContactID.VBtoSQLEgal
            sql = sql & " AND CompanyCode" & .CompanyCode.VBtoSQLEgal
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = UpdateContact(Contact, mdb, False)
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        UpdateB2BContact = bOk
    End Function

    ''' <summary>
    ''' Updates the shared row, then Name and Description in Group_Contact, stopping at the first
    ''' failure and ending its own transaction only when GCommit is True.
    ''' </summary>
    Public Function UpdateGroupContact(ByVal Contact As GGroupContact, ByVal mdb As GMDB, ByVal GCommit As Boolean) As Boolean
        Dim sql As String
        Dim bOk As Boolean = True
        With Contact
            Call TruncateFields(Contact)
            sql = "UPDATE Group_Contact SET Name=" & .Name.VBtoSQL
            sql = sql & ", Description=" & .Description.VBtoSQL
            sql = sql & " WHERE ContactID" & .ContactID.VBtoSQLEgal
            sql = sql & " AND CompanyCode" & .CompanyCode.VBtoSQLEgal
        End With
        If GCommit Then
            bOk = mdb.BeginTransaction
        End If
        If bOk Then
            bOk = UpdateContact(Contact, mdb, False)
        End If
        If bOk Then
            bOk = mdb.ExecuteQuery(sql)
        End If
        If GCommit Then mdb.EndTransaction(bOk)
        'Evtl. Fehlerbehandlung durchführen
        If Not bOk Then
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contact.CompanyCode.Value & " " & Contact.ContactID.Value
        End If
        UpdateGroupContact = bOk
    End Function

    ''' <summary>
    ''' Clips the shared string fields to the lengths passed to GGlobal.TruncateString. Which
    ''' overload runs depends on the declared type of the argument at the call site, not on its
    ''' runtime type.
    ''' </summary>
    Private Sub TruncateFields(ByVal obj As GContact)
        With obj
            GGlobal.TruncateString(.Abbreviation.Value, 32)
            GGlobal.TruncateString(.Salutation.Value, 32)
            GGlobal.TruncateString(.Phone.Value, 64)
            GGlobal.TruncateString(.MobilePhone.Value, 64)
            GGlobal.TruncateString(.Fax.Value, 64)
            GGlobal.TruncateString(.EMail.Value, 64)
            GGlobal.TruncateString(.Website.Value, 64)
            GGlobal.TruncateString(.DTAContactID.Value, 36)
        End With
    End Sub

    ''' <summary>
    ''' Clips the B2C text fields to 32 or 64 and passes BirthDate to GGlobal.TruncateDate; the
    ''' shared fields are handled separately by the GContact overload.
    ''' </summary>
    Private Sub TruncateFields(ByVal obj As GB2CContact)
        With obj
            GGlobal.TruncateString(.Title.Value, 32)
            GGlobal.TruncateString(.FirstName.Value, 64)
            GGlobal.TruncateString(.MiddleName.Value, 64)
            GGlobal.TruncateString(.AdditionalFirstName.Value, 64)
            GGlobal.TruncateString(.AdditionalLastName.Value, 64)
            GGlobal.TruncateString(.Nationality.Value, 64)
            GGlobal.TruncateDate(.BirthDate.Value)
        End With
    End Sub

    ''' <summary>
    ''' Clips the B2B text fields, giving Description the longer 256 limit and the other fields 64.
    ''' </summary>
    Private Sub TruncateFields(ByVal obj As GB2BContact)
        With obj
            GGlobal.TruncateString(.Name.Value, 64)
            GGlobal.TruncateString(.Description.Value, 256)
            GGlobal.TruncateString(.AdditionalName.Value, 64)
            GGlobal.TruncateString(.Iban.Value, 64)
            GGlobal.TruncateString(.Unique_Id.Value, 64)
        End With
    End Sub

    ''' <summary>
    ''' Clips the group fields with the same limits that the B2B overload uses for Name and
    ''' Description.
    ''' </summary>
    Private Sub TruncateFields(ByVal obj As GGroupContact)
        With obj
            GGlobal.TruncateString(.Name.Value, 64)
            GGlobal.TruncateString(.Description.Value, 256)
        End With
    End Sub

End Class
