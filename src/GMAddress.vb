''' <summary>
''' Stores, deletes and loads contact addresses in the Address table, keyed by company code, contact
''' ID and internal reference. The write methods build SQL text from the field values and run it on
''' a GMDB connection, wrapping it in their own transaction only when GCommit is True. The read
''' methods run a SELECT and copy each row into a GAddress through InitWithResult. Each method
''' reports success as a Boolean and, on failure, writes the class name, method name and contact key
''' into [Error]. FindLastAddress is built on FindAllContactAddresses.
''' </summary>
Friend Class GMAddress

#Region " Method Group "
    'Instanciation;Termination

    Public Sub New()
    End Sub
#End Region

#Region " Method Group "
    ' Action

    Private Sub TruncateFields(ByRef obj As GAddress)
        ' Passes each text field's value to TruncateString with a per-column limit: 64 for the
        ' four address lines, City and Region, 50 for Country and 16 for PostalCode.
        With obj
            TruncateString(.FirstAddress.Value, 64)
            TruncateString(.SecondAddress.Value, 64)
            TruncateString(.ThirdAddress.Value, 64)
            TruncateString(.FourthAddress.Value, 64)
            TruncateString(.City.Value, 64)
            TruncateString(.Region.Value, 64)
            TruncateString(.Country.Value, 50)
            TruncateString(.PostalCode.Value, 16)
        End With
    End Sub
#End Region

#Region " Method Group "
    'CRUD;Create,Read,Update,Delete

    Public Function AddNewAddress(Address As GAddress,
                                  mdb As GBasic.GMDB,
                                  GCommit As Boolean) As Boolean
        Dim R As Boolean = True
        Dim SQLQuery As String

        ' The Address passed in has its fields cut to the column limits before the INSERT text is
        ' built from them, so the caller's object reflects the stored values.
        TruncateFields(Address)

        SQLQuery = "INSERT INTO Address (Contact_CompanyCode, Contact_ContactID, InternalRef, Position, FirstAddress, SecondAddress,"
        SQLQuery &= " ThirdAddress,FourthAddress,City,Region, Country, PostalCode)"

        ' Text fields are rendered through VBtoSQL, and the values must follow the same order as
        ' the column list above.
        SQLQuery &= " VALUES (" & Address.Contact_CompanyCode.VBtoSQL
        SQLQuery &= "," & Address.Contact_ContactID.VBtoSQL
        SQLQuery &= "," & Address.InternalRef.VBtoSQL
        ' Position is concatenated directly, with no VBtoSQL conversion, so a Position of 3 adds
        ' ",3" to the VALUES list.
        SQLQuery &= "," & Address.Position
        SQLQuery &= "," & Address.FirstAddress.VBtoSQL
        SQLQuery &= "," & Address.SecondAddress.VBtoSQL
        SQLQuery &= "," & Address.ThirdAddress.VBtoSQL
        SQLQuery &= "," & Address.FourthAddress.VBtoSQL
        SQLQuery &= "," & Address.City.VBtoSQL
        SQLQuery &= "," & Address.Region.VBtoSQL
        SQLQuery &= "," & Address.Country.VBtoSQL
        SQLQuery &= "," & Address.PostalCode.VBtoSQL

        SQLQuery &= ")"

        ' With GCommit False, R stays True and the statement runs inside whatever transaction the
        ' caller already holds.
        If GCommit Then R = mdb.BeginTransaction()

        ' The statement runs only if starting the transaction succeeded.
        If R Then R = mdb.ExecuteQuery(SQLQuery)

        ' EndTransaction is given R, so the query's outcome is passed to the transaction end.
        If GCommit Then mdb.EndTransaction(R)

        ' The error details carry only the contact key, not InternalRef.
        If Not R Then
            [Error].Class = Me.GetType.Name
            [Error].Method = Reflection.MethodBase.GetCurrentMethod.Name
            [Error].Info = Address.Contact_CompanyCode.Value & " " & Address.Contact_ContactID.Value
        End If

        AddNewAddress = R

    End Function
    Public Function DeleteAddress(Contact_CompanyCode As GBasic.GBString,
                                  Contact_ContactID As GBasic.GBString,
                                  InternalRef As GBasic.GBString,
                                  GCommit As Boolean) As Boolean
        Dim R As Boolean = True
        Dim SQLQuery As String

        SQLQuery = "DELETE FROM Address"
        ' All three key parts are matched, so at most the rows with this exact company, contact
        ' and internal reference are removed. VBtoSQLEgal supplies the comparison operator and
        ' value.
        SQLQuery &= " WHERE Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
        SQLQuery &= " AND Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal
        SQLQuery &= " AND InternalRef" & InternalRef.VBtoSQLEgal

        ' Unlike the other write methods, this one takes no connection parameter and runs on MDB.
        If GCommit Then R = MDB.BeginTransaction()

        If R Then R = MDB.ExecuteQuery(SQLQuery)

        If GCommit Then MDB.EndTransaction(R)

        If Not R Then
            [Error].Class = Me.GetType.Name
            [Error].Method = Reflection.MethodBase.GetCurrentMethod.Name
            [Error].Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
        End If

        DeleteAddress = R

    End Function

    Public Function DeleteAllContactAddresses(Contact_CompanyCode As GBasic.GBString,
                                              Contact_ContactID As GBasic.GBString,
                                              mdb As GBasic.GMDB,
                                              GCommit As Boolean) As Boolean
        Dim R As Boolean = True
        Dim SQLQuery As String

        ' Matches only company code and contact ID, so every address of that contact is removed
        ' whatever its InternalRef.
        SQLQuery = "DELETE FROM Address"
        SQLQuery &= " WHERE Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
        SQLQuery &= " AND Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal

        If GCommit Then R = mdb.BeginTransaction()

        If R Then R = mdb.ExecuteQuery(SQLQuery)

        If GCommit Then mdb.EndTransaction(R)

        If Not R Then
            [Error].Class = Me.GetType.Name
            [Error].Method = Reflection.MethodBase.GetCurrentMethod.Name
            [Error].Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
        End If

        DeleteAllContactAddresses = R

    End Function
    Public Function FindAddress(Contact_CompanyCode As GBasic.GBString,
                                Contact_ContactID As GBasic.GBString,
                                InternalRef As GBasic.GBString,
                                ByRef Address As GAddress) As Boolean
        Dim R As Boolean
        Dim SQLQuery As String
        Dim RS As GBasic.GMDBResultSet = Nothing

        SQLQuery = "SELECT Contact_CompanyCode, Contact_ContactID, InternalRef, Position, FirstAddress, SecondAddress,"
        SQLQuery &= " ThirdAddress,FourthAddress,City,Region, Country, PostalCode"
        SQLQuery &= " FROM Address"
        SQLQuery &= " WHERE Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
        SQLQuery &= " AND Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal
        SQLQuery &= " AND InternalRef" & InternalRef.VBtoSQLEgal

        ' Success here means only that the query ran.
        R = MDB.ExecuteQueryWithResultNoNbr(SQLQuery, RS)
        ' Short-circuiting keeps RS.EOF from being read when the query failed; an empty result
        ' also counts as not found.
        R = R AndAlso Not RS.EOF

        If R Then
            ' Only the first returned row is copied into Address.
            InitWithResult(RS, MDB.BaseType, Address)
        Else
            [Error].Class = Me.GetType.Name
            [Error].Method = Reflection.MethodBase.GetCurrentMethod.Name
            [Error].Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
        End If

        ' RS may still be Nothing if the query never produced a result set.
        If RS IsNot Nothing Then RS.Close()

        FindAddress = R

    End Function
    Public Function FindAllContactAddresses(Contact_CompanyCode As GBasic.GBString,
                                            Contact_ContactID As GBasic.GBString,
                                            ByRef Addresses As GCollectionGAddress) As Boolean
        Dim R As Boolean
        Dim RB As Boolean
        Dim SQLQuery As String
        Dim RS As GBasic.GMDBResultSet = Nothing

        SQLQuery = "SELECT Contact_CompanyCode, Contact_ContactID, InternalRef, Position, FirstAddress, SecondAddress,"
        SQLQuery &= " ThirdAddress,FourthAddress,City,Region, Country, PostalCode"
        SQLQuery &= " FROM Address"
        SQLQuery &= " WHERE Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
        SQLQuery &= " AND Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal
        ' Ordering by Position is what lets FindLastAddress take the final collection item as the
        ' highest position.
        SQLQuery &= " ORDER BY Position"

        ' A query that runs but returns no rows still yields True with nothing added.
        RB = MDB.ExecuteQueryWithResultNoNbr(SQLQuery, RS)

        If Not RB Then
            [Error].Class = Me.GetType.Name
            [Error].Method = Reflection.MethodBase.GetCurrentMethod.Name
            [Error].Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
            R = False
        Else
            If RB Then
                Do While Not RS.EOF
                    ' A fresh GAddress per row is needed so each collection entry is a separate
                    ' object rather than the same one overwritten.
                    Dim Address As New GAddress

                    InitWithResult(RS, MDB.BaseType, Address)

                    ' Rows are appended to whatever Addresses already holds; the collection is not
                    ' cleared first.
                    Addresses.Add(Address, Nothing, Nothing, Nothing)

                    RS.MoveNext()
                Loop
            End If

            If RS IsNot Nothing Then RS.Close()

            R = RB
        End If

        FindAllContactAddresses = R

    End Function

    ''' <summary>
    ''' Returns False when the lookup fails or the contact has no addresses; in both cases Address
    ''' is left unchanged.
    ''' </summary>
    Public Function FindLastAddress(Contact As GContact,
                                    ByRef Address As GAddress) As Boolean
        'The last address in the position field 

        Dim ResultCollection As New GCollectionGAddress
        Dim R As Boolean

        R = FindAllContactAddresses(Contact.CompanyCode,
                                    Contact.ContactID,
                                    ResultCollection)

        If R Then
            If ResultCollection.Count > 0 Then
                ' Takes the item at index Count. With Positions 1, 2 and 5, Count is 3, so the
                ' Position 5 address is returned.
                Address = ResultCollection.Item(ResultCollection.Count)
            Else
                R = False
            End If
        End If

        FindLastAddress = R

    End Function
#End Region

#Region " Method Group "
    'Output

    Private Sub InitWithResult(result As GBasic.GMDBResultSet,
                               BaseType As GBasic.GDeclaration.EDBDriverType,
                               ByRef Address As GAddress)

        ' Each GBString field converts its column value through SQLToVB, and the column names here
        ' must match those selected in FindAddress and FindAllContactAddresses.
        Address.Contact_CompanyCode.SQLToVB(result.rdoColumns("Contact_CompanyCode").Value)
        Address.Contact_ContactID.SQLToVB(result.rdoColumns("Contact_ContactID").Value)
        Address.InternalRef.SQLToVB(result.rdoColumns("InternalRef").Value)
        ' Position is assigned directly from the column value, without SQLToVB.
        Address.Position = result.rdoColumns("Position").Value
        Address.FirstAddress.SQLToVB(result.rdoColumns("FirstAddress").Value)
        Address.SecondAddress.SQLToVB(result.rdoColumns("SecondAddress").Value)
        Address.ThirdAddress.SQLToVB(result.rdoColumns("ThirdAddress").Value)
        Address.FourthAddress.SQLToVB(result.rdoColumns("FourthAddress").Value)
        Address.City.SQLToVB(result.rdoColumns("City").Value)
        Address.Region.SQLToVB(result.rdoColumns("Region").Value)
        Address.Country.SQLToVB(result.rdoColumns("Country").Value)
        Address.PostalCode.SQLToVB(result.rdoColumns("PostalCode").Value)

    End Sub

#End Region

End Class
