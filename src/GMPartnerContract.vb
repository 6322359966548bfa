''' <summary>
''' Reads and writes rows of the PartnerContract table, keyed by four columns (Partner_CompanyCode,
''' Partner_Code, Contract_CompanyCode, Contract_Code), and of the PartnerContractLock table, which
''' uses the same four-column key plus a PublicationRunning flag. Every read builds a SELECT from
''' GetFieldList, runs it on a GMDB and turns each row into a GPartnerContract through
''' InitWithResult, so the column list and that mapping must stay in step. Every write takes a
''' GCommit flag: when it is True the method opens and ends its own transaction on GGlobal.MDB, and
''' when it is False the statement runs inside whatever transaction the caller already holds. Failed
''' reads record the class, the method name and the key values in GGlobal.Error and return False or
''' an empty list.
''' </summary>
Class GMPartnerContract

#Region "Find"

    Public Function Find(ByVal Partner_CompanyCode As GBasic.GBString,
                         ByVal Partner_Code As GBasic.GBString,
                         ByVal Contract_CompanyCode As GBasic.GBString,
                         ByVal Contract_Code As GBasic.GBString,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        ' Uses the shared GGlobal.MDB connection. The result follows the rules of the overload
        ' that takes an explicit GMDB.
        Return Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GGlobal.MDB, PartnerContract)

    End Function

    Public Function Find(ByVal Partner_CompanyCode As GBasic.GBString,
                         ByVal Partner_Code As GBasic.GBString,
                         ByVal Contract_CompanyCode As GBasic.GBString,
                         ByVal Contract_Code As GBasic.GBString,
                         ByVal mdb As GBasic.GMDB,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        ' Starts as Nothing so the Close at the end runs only when the query call has actually set
        ' a result set.
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        ' Each key value's VBtoSQLEgal text is appended directly after the column name, with no
        ' operator written here.
        SelectString = SelectString + " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Partner_Code" & Partner_Code.VBtoSQLEgal
        SelectString = SelectString + " AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Contract_Code" & Contract_Code.VBtoSQLEgal
        ' The Boolean from the query call becomes the working return value. The branches below
        ' then narrow it to the single-row case.
        Find = mdb.ExecuteQueryWithResultNoNbr(SelectString, result)
        ' AndAlso matters here: when the query fails, result may still be Nothing, and EOF must
        ' not be read from it.
        If Find AndAlso Not result.EOF Then
            ' Fills the caller's object in place. PartnerContract must already be an instance and
            ' not Nothing, because InitWithResult sets its members rather than creating it.
            InitWithResult(result, mdb.BaseType, PartnerContract)
            result.MoveNext()
            ' Succeeds only when exactly one row matches. With two rows the object is filled from
            ' the first row, MoveNext leaves EOF False, and Find returns False without recording
            ' an error.
            Find = result.EOF
        Else
            ' In this overload both a failed query and an empty result reach this branch, so "not
            ' found" is also logged as an error with all four key values.
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value & " " &
                                 Contract_CompanyCode.Value & " " & Contract_Code.Value
            Find = False
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    ''' <summary>
    ''' Uses the shared GGlobal.MDB connection. The result follows the rules of the overload that
    ''' takes an explicit GMDB.
    ''' </summary>
    Public Function Find(ByVal ClientID As GBasic.GBString,
                         ByVal Login As GBasic.GBString,
                         ByVal Password As GBasic.GBString,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        Return Find(ClientID, Login, Password, GGlobal.MDB, PartnerContract)

    End Function

    ''' <summary>
    ''' Looks up a contract by ClientID, Login and Password instead of the four-column key. It
    ''' returns True only when exactly one row matches.
    ''' </summary>
    Public Function Find(ByVal ClientID As GBasic.GBString,
                         ByVal Login As GBasic.GBString,
                         ByVal Password As GBasic.GBString,
                         ByVal mdb As GBasic.GMDB,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " WHERE ClientID" & ClientID.VBtoSQLEgal
        SelectString = SelectString + " AND Login" & Login.VBtoSQLEgal
        SelectString = SelectString + " AND Password" & Password.VBtoSQLEgal
        Find = mdb.ExecuteQueryWithResultNoNbr(SelectString, result)
        If Find AndAlso Not result.EOF Then
            InitWithResult(result, mdb.BaseType, PartnerContract)
            result.MoveNext()
            Find = result.EOF
        ElseIf Find Then
            Find = False
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            ' Only ClientID and Login go into the error info, and the Password value is left out.
            GGlobal.Error.Info = ClientID.Value & " " & Login.Value
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    ''' <summary>
    ''' Matches on ClientID within one partner company. As in the other Find overloads, zero rows or
    ''' more than one row gives False, and only a failed query is logged.
    ''' </summary>
    Public Function Find(ByVal CompanyCode As GBasic.GBString,
                         ByVal ClientID As GBasic.GBString,
                         ByVal mdb As GBasic.GMDB,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " WHERE ClientID" & ClientID.VBtoSQLEgal
        SelectString = SelectString + " AND Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
        Find = mdb.ExecuteQueryWithResultNoNbr(SelectString, result)
        If Find AndAlso Not result.EOF Then
            InitWithResult(result, mdb.BaseType, PartnerContract)
            result.MoveNext()
            Find = result.EOF
        ElseIf Find Then
            Find = False
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ClientID.Value
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    Public Function Find(ByVal CompanyCode As GBasic.GBString,
                         ByVal ClientID As GBasic.GBString,
                         ByRef PartnerContract As GPartnerContract) As Boolean

        ' Uses the shared GGlobal.MDB connection with the same one-row rule.
        Return Find(CompanyCode, ClientID, GGlobal.MDB, PartnerContract)

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Always returns a list and never Nothing. A failed query and a company with no rows both
    ''' yield an empty list, so callers must check GGlobal.Error to tell them apart.
    ''' </summary>
    Public Function GetAllFromCompany(ByVal CompanyCode As GBasic.GBString, ByVal mdb As GBasic.GMDB) As List(Of GPartnerContract)

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String
        Dim PartnerContract As GPartnerContract

        GetAllFromCompany = New List(Of GPartnerContract)

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
        ' Rows come back sorted by partner company and then partner code. The list keeps that
        ' order because rows are appended as they are read.
        SelectString = SelectString + " ORDER BY Partner_CompanyCode, Partner_Code"
        If mdb.ExecuteQueryWithResultNoNbr(SelectString, result) Then
            While Not result.EOF
                ' A fresh object is needed for each row, because InitWithResult overwrites the
                ' members of whatever object it is given.
                PartnerContract = New GPartnerContract
                InitWithResult(result, mdb.BaseType, PartnerContract)
                GetAllFromCompany.Add(PartnerContract)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = CompanyCode.Value
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    ''' <summary>
    ''' Loads every row in the table on the given connection, in partner order. On failure it
    ''' returns an empty list and records no key info.
    ''' </summary>
    Public Function GetAll(ByVal mdb As GBasic.GMDB) As List(Of GPartnerContract)

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String
        Dim PartnerContract As GPartnerContract

        GetAll = New List(Of GPartnerContract)

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " ORDER BY Partner_CompanyCode, Partner_Code"
        If mdb.ExecuteQueryWithResultNoNbr(SelectString, result) Then
            While Not result.EOF
                PartnerContract = New GPartnerContract
                InitWithResult(result, mdb.BaseType, PartnerContract)
                GetAll.Add(PartnerContract)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    ''' <summary>
    ''' Lists every contract linked to one partner. This overload always uses GGlobal.MDB and has no
    ''' connection parameter.
    ''' </summary>
    Public Function GetContracts(ByVal Partner_CompanyCode As GBasic.GBString,
                                 ByVal Partner_Code As GBasic.GBString) As List(Of GPartnerContract)

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String
        Dim PartnerContract As GPartnerContract

        GetContracts = New List(Of GPartnerContract)

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Partner_Code" & Partner_Code.VBtoSQLEgal
        ' The connection is read from GGlobal.MDB here, and its BaseType is read from the same
        ' object below, so both refer to one driver.
        If GGlobal.MDB.ExecuteQueryWithResultNoNbr(SelectString, result) Then
            While Not result.EOF
                PartnerContract = New GPartnerContract
                InitWithResult(result, GGlobal.MDB.BaseType, PartnerContract)
                GetContracts.Add(PartnerContract)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value
        End If

        If Not result Is Nothing Then result.Close()

    End Function

    ''' <summary>
    ''' Appends the partner links of one contract to the collection the caller passes in. The
    ''' collection is not cleared, so earlier entries stay in front of the new ones.
    ''' </summary>
    Public Function GetContracts(ByVal Contract As GContract,
                                 ByRef PartnerContracts As GCollectionGPartnerContract) As Boolean

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String
        Dim nbr As Integer
        Dim PartnerContract As GPartnerContract

        SelectString = "SELECT " & GetFieldList()
        SelectString = SelectString + " FROM PartnerContract"
        SelectString = SelectString + " WHERE Contract_CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Contract_Code" & Contract.Code.VBtoSQLEgal
        ' This variant of the query call also reports a row count in nbr, which the next line uses
        ' to treat "no rows" as a failure.
        GetContracts = GGlobal.MDB.ExecuteQueryWithResult(SelectString, result, nbr)
        ' Example: the query succeeds with nbr = 0, so the result becomes False and the else
        ' branch logs the contract's company code and code. The collection is left unchanged.
        GetContracts = GetContracts And nbr > 0


        If GetContracts Then
            While Not result.EOF
                PartnerContract = New GPartnerContract
                InitWithResult(result, GGlobal.MDB.BaseType, PartnerContract)
                PartnerContracts.Add(PartnerContract)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Contract.CompanyCode.Value & " " & Contract.Code.Value
        End If

        If Not result Is Nothing Then result.Close()

    End Function

#End Region

#Region "Table avec FK CompanyCode, Code"

#Region "Update"

    ''' <summary>
    ''' Rewrites the eight non-key columns of the row identified by the object's four key fields.
    ''' The key columns appear only in WHERE, so a key cannot be changed through this method.
    ''' </summary>
    Public Function Update(ByVal PartnerContract As GPartnerContract,
                           ByVal GCommit As Boolean) As Boolean

        Dim UpdateString As String

        Update = True
        ' If BeginTransaction fails, the UPDATE is skipped and EndTransaction is still called
        ' below with False.
        If GCommit Then Update = GGlobal.MDB.BeginTransaction
        If Update Then
            UpdateString = "UPDATE PartnerContract SET ClientID=" & PartnerContract.ClientID.VBtoSQL
            UpdateString = UpdateString + ",Login=" & PartnerContract.Login.VBtoSQL
            UpdateString = UpdateString + ",Password=" & PartnerContract.Password.VBtoSQL
            ' Date and DepotAllowed values are formatted for the active driver via
            ' GGlobal.MDB.BaseType. InitWithResult reads DepotAllowed back using the same driver
            ' type.
            UpdateString = UpdateString + ",LastPublishDate=" & PartnerContract.LastPublishDate.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
            ' Enums are stored as their integer values, and InitWithResult converts them back with
            ' CType. Renumbering those enum members would change how existing rows read.
            UpdateString = UpdateString + ",LastPublishState=" & CInt(PartnerContract.LastPublishState)
            UpdateString = UpdateString + ",PublishType=" & CInt(PartnerContract.PublishType)
            UpdateString = UpdateString + ",DepotAllowed=" & PartnerContract.DepotAllowed.VBtoSQL(GGlobal.MDB.BaseType)
            ' FavouriteDomain is written as its ToString text without quoting, matching the
            ' Integer that InitWithResult reads back.
            UpdateString = UpdateString + ",FavouriteDomain=" & PartnerContract.FavouriteDomain.ToString
            UpdateString = UpdateString + " WHERE Partner_CompanyCode" & PartnerContract.Partner_CompanyCode.VBtoSQLEgal
            UpdateString = UpdateString + " AND Partner_Code" & PartnerContract.Partner_Code.VBtoSQLEgal
            UpdateString = UpdateString + " AND Contract_CompanyCode" & PartnerContract.Contract_CompanyCode.VBtoSQLEgal
            UpdateString = UpdateString + " AND Contract_Code" & PartnerContract.Contract_Code.VBtoSQLEgal
            Update = GGlobal.MDB.ExecuteQuery(UpdateString)
        End If
        ' Passes the statement's outcome to EndTransaction, so the transaction opened above is
        ' ended with the success or failure of this single write.
        If GCommit Then GGlobal.MDB.EndTransaction(Update)

    End Function

#End Region

#Region "AddNew"

    ''' <summary>
    ''' Inserts one row holding all twelve columns of the object. It follows the same GCommit
    ''' transaction pattern as Update.
    ''' </summary>
    Public Function AddNew(ByVal PartnerContract As GPartnerContract,
                           ByVal GCommit As Boolean) As Boolean

        Dim InsertString As String

        AddNew = True
        If GCommit Then AddNew = GGlobal.MDB.BeginTransaction
        If AddNew Then
            ' The column list and the VALUES sequence below are matched by position. Adding or
            ' reordering a column means changing both places in the same order.
            InsertString = "INSERT INTO PartnerContract(Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,ClientID,"
            InsertString &= "Login,Password,LastPublishDate,LastPublishState,PublishType,DepotAllowed,FavouriteDomain)"
            InsertString = InsertString + "VALUES (" & PartnerContract.Partner_CompanyCode.VBtoSQL()
            InsertString = InsertString + "," & PartnerContract.Partner_Code.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.Contract_CompanyCode.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.Contract_Code.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.ClientID.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.Login.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.Password.VBtoSQL
            InsertString = InsertString + "," & PartnerContract.LastPublishDate.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
            InsertString = InsertString + "," & CInt(PartnerContract.LastPublishState)
            InsertString = InsertString + "," & CInt(PartnerContract.PublishType)
            InsertString = InsertString + "," & PartnerContract.DepotAllowed.VBtoSQL(GGlobal.MDB.BaseType)
            InsertString = InsertString + "," & PartnerContract.FavouriteDomain.ToString
            InsertString = InsertString + ")"
            AddNew = GGlobal.MDB.ExecuteQuery(InsertString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(AddNew)

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Removes exactly one link, selected by all four key fields of the given object.
    ''' </summary>
    Public Function Delete(ByVal PartnerContract As GPartnerContract,
                           ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        Delete = True
        If GCommit Then Delete = GGlobal.MDB.BeginTransaction
        If Delete Then
            DeleteString = "DELETE FROM PartnerContract"
            DeleteString = DeleteString + " WHERE Partner_CompanyCode" & PartnerContract.Partner_CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Partner_Code" & PartnerContract.Partner_Code.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_CompanyCode" & PartnerContract.Contract_CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_Code" & PartnerContract.Contract_Code.VBtoSQLEgal
            Delete = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(Delete)

    End Function

    ''' <summary>
    ''' Removes every partner link of one contract, matching on the contract's company code and code
    ''' only. DeleteLock(Contract) clears the matching lock rows.
    ''' </summary>
    Public Function Delete(ByVal Contract As GContract,
                           ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        Delete = True
        If GCommit Then Delete = GGlobal.MDB.BeginTransaction
        If Delete Then
            DeleteString = "DELETE FROM PartnerContract"
            DeleteString = DeleteString + " WHERE Contract_CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_Code" & Contract.Code.VBtoSQLEgal
            Delete = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(Delete)

    End Function

    ''' <summary>
    ''' Removes every contract link of one partner, whatever the contract.
    ''' </summary>
    Public Function Delete(ByVal Partner_CompanyCode As GBasic.GBString,
                           ByVal Partner_Code As GBasic.GBString,
                           ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        Delete = True
        If GCommit Then Delete = GGlobal.MDB.BeginTransaction
        If Delete Then
            DeleteString = "DELETE FROM PartnerContract"
            DeleteString = DeleteString + " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Partner_Code" & Partner_Code.VBtoSQLEgal
            Delete = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(Delete)

    End Function

#End Region

    ''' <summary>
    ''' The single column list shared by every SELECT on PartnerContract. InitWithResult reads these
    ''' columns by name, so each one it reads must appear here.
    ''' </summary>
    Private Function GetFieldList() As String

        GetFieldList = "Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,ClientID,Login,Password,LastPublishDate,LastPublishState,PublishType,DepotAllowed,FavouriteDomain"

    End Function

#Region "InitWithResult"

    ''' <summary>
    ''' Copies one result-set row into an existing GPartnerContract. It reads the current row only
    ''' and does not advance the cursor, so callers call MoveNext themselves.
    ''' </summary>
    Private Sub InitWithResult(ByVal result As GBasic.GMDBResultSet,
                               ByVal BaseType As GBasic.GDeclaration.EDBDriverType,
                               ByRef PartnerContract As GPartnerContract)

        PartnerContract.Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
        PartnerContract.Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
        PartnerContract.Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
        PartnerContract.Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
        PartnerContract.ClientID.SQLToVB(result.rdoColumns("ClientID").Value)
        PartnerContract.Login.SQLToVB(result.rdoColumns("Login").Value)
        PartnerContract.Password.SQLToVB(result.rdoColumns("Password").Value)
        PartnerContract.LastPublishDate.SQLToVB(result.rdoColumns("LastPublishDate").Value)
        ' CType converts the stored integer straight to the enum. A value with no matching member
        ' still converts, but it names no member of the enum.
        PartnerContract.LastPublishState = CType(result.rdoColumns("LastPublishState").Value, GDeclaration.ELastPublishState)
        PartnerContract.PublishType = CType(result.rdoColumns("PublishType").Value, GDeclaration.EPublishType)
        ' DepotAllowed is the only field that needs the driver type on read, mirroring the
        ' BaseType-aware VBtoSQL used on write.
        PartnerContract.DepotAllowed.SQLToVB(result.rdoColumns("DepotAllowed").Value, BaseType)
        PartnerContract.FavouriteDomain = CType(result.rdoColumns("FavouriteDomain").Value, Integer)

    End Sub

#End Region

#End Region

#Region "PartnerContractLock"

#Region "Find"

    ''' <summary>
    ''' Reads one lock row by the four-column key, with the same rule as the four-key Find. No match
    ''' or a failed query is logged and returns False, and more than one match returns False after
    ''' filling from the first row.
    ''' </summary>
    Public Function FindLock(ByVal Partner_CompanyCode As GBasic.GBString,
                             ByVal Partner_Code As GBasic.GBString,
                             ByVal Contract_CompanyCode As GBasic.GBString,
                             ByVal Contract_Code As GBasic.GBString,
                             ByVal mdb As GBasic.GMDB,
                             ByRef PartnerContractLock As GpartnerContractLock) As Boolean

        Dim result As GBasic.GMDBResultSet = Nothing
        Dim SelectString As String

        ' Lists its own columns instead of calling GetFieldList, since the lock table has a
        ' different shape. The columns must match those read in InitLockWithResult.
        SelectString = "SELECT Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,PublicationRunning"
        SelectString = SelectString + " FROM PartnerContractLock"
        SelectString = SelectString + " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Partner_Code" & Partner_Code.VBtoSQLEgal
        SelectString = SelectString + " AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal
        SelectString = SelectString + " AND Contract_Code" & Contract_Code.VBtoSQLEgal
        ' AndAlso keeps EOF from being read when the query call fails and result may still be
        ' Nothing.
        If mdb.ExecuteQueryWithResultNoNbr(SelectString, result) AndAlso Not result.EOF Then
            InitLockWithResult(result, mdb.BaseType, PartnerContractLock)
            result.MoveNext()
            FindLock = result.EOF
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodInfo.GetCurrentMethod.Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value & " " &
                                 Contract_CompanyCode.Value & " " & Contract_Code.Value
            FindLock = False
        End If

        If Not result Is Nothing Then result.Close()

    End Function

#End Region

    ''' <summary>
    ''' Fills an existing lock object from the current row. PublicationRunning is converted with the
    ''' driver type, in the same way that UpdateLock and AddNewLock write it.
    ''' </summary>
    Private Sub InitLockWithResult(ByVal result As GBasic.GMDBResultSet,
                                   ByVal BaseType As GBasic.GDeclaration.EDBDriverType,
                                   ByRef PartnerContractLock As GpartnerContractLock)

        PartnerContractLock.Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
        PartnerContractLock.Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
        PartnerContractLock.Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
        PartnerContractLock.Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
        PartnerContractLock.PublicationRunning.SQLToVB(result.rdoColumns("PublicationRunning").Value, BaseType)

    End Sub

#Region "Delete"

    ''' <summary>
    ''' Removes every lock row that has no PartnerContract row with the same four key values.
    ''' Example: a lock for partner P1 and contract C1 whose link was removed by Delete is dropped,
    ''' while locks whose link still exists are kept.
    ''' </summary>
    Public Function DeleteLockUnlinked(ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        DeleteLockUnlinked = True
        If GCommit Then DeleteLockUnlinked = GGlobal.MDB.BeginTransaction
        If DeleteLockUnlinked Then
            DeleteString = "DELETE FROM PartnerContractLock WHERE NOT EXISTS"
            DeleteString = DeleteString + " (SELECT Partner_CompanyCode, Partner_Code,"
            ' The subquery is correlated through the alias W, so each lock row is compared with
            ' PartnerContract on all four key columns.
            DeleteString = DeleteString + " Contract_CompanyCode, Contract_Code FROM PartnerContract as W"
            DeleteString = DeleteString + " WHERE PartnerContractLock.Partner_CompanyCode = W.Partner_CompanyCode"
            DeleteString = DeleteString + " AND PartnerContractLock.Partner_Code = W.Partner_Code"
            DeleteString = DeleteString + " AND PartnerContractLock.Contract_CompanyCode = W.Contract_CompanyCode"
            DeleteString = DeleteString + " AND PartnerContractLock.Contract_Code = W.Contract_Code)"
            DeleteLockUnlinked = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(DeleteLockUnlinked)

    End Function

    ''' <summary>
    ''' Removes the single lock identified by the object's four key fields.
    ''' </summary>
    Public Function DeleteLock(ByVal PartnerContractLock As GpartnerContractLock,
                               ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        DeleteLock = True
        If GCommit Then DeleteLock = GGlobal.MDB.BeginTransaction
        If DeleteLock Then
            DeleteString = "DELETE FROM PartnerContractLock"
            DeleteString = DeleteString + " WHERE Partner_CompanyCode" & PartnerContractLock.Partner_CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Partner_Code" & PartnerContractLock.Partner_Code.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_CompanyCode" & PartnerContractLock.Contract_CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_Code" & PartnerContractLock.Contract_Code.VBtoSQLEgal
            DeleteLock = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(DeleteLock)

    End Function

    ''' <summary>
    ''' Removes the locks for every partner of one contract, the lock-table counterpart of
    ''' Delete(Contract).
    ''' </summary>
    Public Function DeleteLock(ByVal Contract As GContract,
                               ByVal GCommit As Boolean) As Boolean

        Dim DeleteString As String

        DeleteLock = True
        If GCommit Then DeleteLock = GGlobal.MDB.BeginTransaction
        If DeleteLock Then
            DeleteString = "DELETE FROM PartnerContractLock"
            DeleteString = DeleteString + " WHERE Contract_CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
            DeleteString = DeleteString + " AND Contract_Code" & Contract.Code.VBtoSQLEgal
            DeleteLock = GGlobal.MDB.ExecuteQuery(DeleteString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(DeleteLock)

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Changes only PublicationRunning for the lock identified by the four key fields. The key
    ''' columns stay in WHERE and are never rewritten.
    ''' </summary>
    Public Function UpdateLock(ByVal PartnerContractLock As GpartnerContractLock,
                               ByVal GCommit As Boolean) As Boolean

        Dim UpdateString As String

        UpdateLock = True
        If GCommit Then UpdateLock = GGlobal.MDB.BeginTransaction
        If UpdateLock Then
            UpdateString = "UPDATE PartnerContractLock SET"
            UpdateString = UpdateString + " PublicationRunning=" & PartnerContractLock.PublicationRunning.VBtoSQL(GGlobal.MDB.BaseType)
            UpdateString = UpdateString + " WHERE Partner_CompanyCode" & PartnerContractLock.Partner_CompanyCode.VBtoSQLEgal
            UpdateString = UpdateString + " AND Partner_Code" & PartnerContractLock.Partner_Code.VBtoSQLEgal
            UpdateString = UpdateString + " AND Contract_CompanyCode" & PartnerContractLock.Contract_CompanyCode.VBtoSQLEgal
            UpdateString = UpdateString + " AND Contract_Code" & PartnerContractLock.Contract_Code.VBtoSQLEgal
            UpdateLock = GGlobal.MDB.ExecuteQuery(UpdateString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(UpdateLock)

    End Function

#End Region

#Region "AddNew"

    ''' <summary>
    ''' Inserts a lock row for one partner/contract pair. The five values follow the order of the
    ''' column list.
    ''' </summary>
    Public Function AddNewLock(ByVal PartnerContractLock As GpartnerContractLock,
                               ByVal GCommit As Boolean) As Boolean

        Dim InsertString As String

        AddNewLock = True
        If GCommit Then AddNewLock = GGlobal.MDB.BeginTransaction
        If AddNewLock Then
            InsertString = "INSERT INTO PartnerContractLock (Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,PublicationRunning)"
            InsertString = InsertString + " VALUES (" & PartnerContractLock.Partner_CompanyCode.VBtoSQL()
            InsertString = InsertString + "," & PartnerContractLock.Partner_Code.VBtoSQL
            InsertString = InsertString + "," & PartnerContractLock.Contract_CompanyCode.VBtoSQL
            InsertString = InsertString + "," & PartnerContractLock.Contract_Code.VBtoSQL
            InsertString = InsertString + "," & PartnerContractLock.PublicationRunning.VBtoSQL(GGlobal.MDB.BaseType)
            InsertString += ")"
            AddNewLock = GGlobal.MDB.ExecuteQuery(InsertString)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(AddNewLock)

    End Function

#End Region

#End Region

End Class
