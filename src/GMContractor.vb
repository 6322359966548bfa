''' <summary>
''' Module for (CRUD) Create, Retrieve, Update and Delete SQL Operation on Contractor table
''' </summary>
Friend Class GMContractor

    Public Function Find(Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, Contract_CompanyCode As GBasic.GBString, Contract_Code As GBasic.GBString, ByRef Contractor As GContractor) As Boolean
        Return Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, GGlobal.MDB, Contractor)
    End Function

    Public Function Find(Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, Contract_CompanyCode As GBasic.GBString, Contract_Code As GBasic.GBString, mdb As GBasic.GMDB, ByRef Contractor As GContractor) As Boolean
        Dim result As GBasic.GMDBResultSet = Nothing
        ' CheckDatabaseType records the reason in GGlobal.Error, so a connection that is not SQL
        ' Server fails before any SQL is built.
        If Not CheckDatabaseType(mdb.BaseType) Then
            Return False
        End If
        Dim Sql As String
        Sql = "SELECT " + GetFieldList()
        ' VBtoSQLEgal supplies both the comparison operator and the quoted value, so no "=" is
        ' written here.
        Sql = Sql & " FROM Contractor WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal()
        Sql = Sql & " AND Partner_Code='GESKI' AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal()
        Sql = Sql & " AND Contract_Code='GESKI'"
        With mdb
            Find = .ExecuteQueryWithResultNoNbr(Sql, result)
            ' AndAlso keeps result.EOF from being read when the query itself failed and result may
            ' still be Nothing; Find is True only when at least one row came back.
            Find = Find AndAlso Not result.EOF
        End With
        If Find Then
            ' Only the current (first) row is copied; InitWithResult reads through
            ' result.rdoColumns, so it has to run before result is closed below.
            InitWithResult(result, mdb.BaseType, Partner_Code, Contract_Code, Contractor)
        Else
            ' On no row or a failed query, Contractor is left untouched and GGlobal.Error gets the
            ' four key values joined by spaces.
            With GGlobal.Error
                .Class = Me.GetType().Name
                .Method = System.Reflection.MethodBase.GetCurrentMethod().Name
                .Info = Partner_CompanyCode.Value + " " + Partner_Code.Value + " " + Contract_CompanyCode.Value + " " + Contract_Code.Value
            End With
        End If
        ' The result set is closed on both the found and the not-found path; it is still Nothing
        ' only when the query produced none.
        If Not result Is Nothing Then
            Call result.Close()
        End If
    End Function

    ''' <summary>
    ''' Writes through the shared GGlobal.MDB only. With GCommit True it opens and ends its own
    ''' transaction; with False the caller must own the transaction.
    ''' </summary>
    Public Function AddNew(Contractor As GContractor, GCommit As Boolean) As Boolean
        Dim insertDate As New GBasic.GBDate
        Dim Sql As String
        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then
            Return False
        End If
        ' The stored InsertDate is taken from the local clock at call time, not from the
        ' Contractor object.
        insertDate.Value = Now
        AddNew = True

        If GCommit Then
            ' If the transaction cannot begin, AddNew becomes False, the insert is skipped and
            ' EndTransaction(False) is still called below.
            AddNew = GGlobal.MDB.BeginTransaction()
        End If
        If AddNew Then
            With Contractor
                Sql = "INSERT INTO Contractor(Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,InsertDate,Contractor)"
                Sql = Sql & "VALUES (" & .Partner_CompanyCode.VBtoSQL()
                Sql = Sql & ", 'GESKI'," & .Contract_CompanyCode.VBtoSQL()
                ' LongDateTimeVBtoSQL takes the driver type because date literal syntax depends on
                ' the database.
                Sql = Sql & ",'GESKI'," & insertDate.LongDateTimeVBtoSQL(GGlobal.MDB.BaseType)
                Sql = Sql & "," & .Contractor.VBtoSQL()
                Sql = Sql & ")"
            End With

            AddNew = GGlobal.MDB.ExecuteQuery(Sql)
        End If

        If GCommit Then
            ' EndTransaction receives the outcome, so the work is committed on success and undone
            ' on failure.
            Call GGlobal.MDB.EndTransaction(AddNew)
        End If
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as AddNew: GCommit True wraps the delete in its own
    ''' transaction, False leaves it to the caller's.
    ''' </summary>
    Public Function Delete(Contractor As GContractor, GCommit As Boolean) As Boolean
        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then
            Return True
        End If
        Dim Sql As String
        Delete = True

        If GCommit Then
            Delete = GGlobal.MDB.BeginTransaction()
        End If
        If Delete Then
            With Contractor
                Sql = "DELETE FROM Contractor"
                Sql = Sql & " WHERE Partner_CompanyCode" & .Partner_CompanyCode.VBtoSQLEgal()
                Sql = Sql & " AND Contract_CompanyCode" & .Contract_CompanyCode.VBtoSQLEgal()
                Delete = GGlobal.MDB.ExecuteQuery(Sql)
            End With
        End If

        If GCommit Then
            Call GGlobal.MDB.EndTransaction(Delete)
        End If
    End Function

    ''' <summary>
    ''' Runs the same steps as the Contractor overload, taking the key values directly instead of
    ''' from an object.
    ''' </summary>
    Public Function Delete(Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, Contract_CompanyCode As GBasic.GBString, Contract_Code As GBasic.GBString, GCommit As Boolean) As Boolean
        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then
            Return True
        End If

        Dim Sql As String
        Delete = True

        If GCommit Then
            Delete = GGlobal.MDB.BeginTransaction()
        End If
        If Delete Then
            With Partner_CompanyCode
                Sql = "DELETE FROM Contractor"
                Sql = Sql & " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal()
                Sql = Sql & " AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal()
                Delete = GGlobal.MDB.ExecuteQuery(Sql)
            End With
        End If

        If GCommit Then
            Call GGlobal.MDB.EndTransaction(Delete)
        End If
    End Function

    ''' <summary>
    ''' Gives the column list for the SELECT in Find; the names match those read back in
    ''' InitWithResult.
    ''' </summary>
    Private Function GetFieldList() As String
        GetFieldList = "Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,InsertDate,Contractor"
    End Function

    ''' <summary>
    ''' Partner_Code and Contract_Code are copied from the arguments rather than read from the row;
    ''' the other four values come from the current row through SQLToVB.
    ''' </summary>
    Private Sub InitWithResult(result As GBasic.GMDBResultSet, BaseType As GBasic.GDeclaration.EDBDriverType, Partner_Code As GBasic.GBString, Contract_Code As GBasic.GBString, ByRef Contractor As GContractor)
        With Contractor
            .Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
            .Partner_Code.Value = Partner_Code.Value
            .Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
            .Contract_Code.Value = Contract_Code.Value
            .InsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)
            .Contractor.SQLToVB(result.rdoColumns("Contractor").Value)
        End With
    End Sub

    ''' <summary>
    ''' Only SQL Server connections pass; any other driver type fills GGlobal.Error with the class,
    ''' the method and a message, then returns False.
    ''' </summary>
    Private Function CheckDatabaseType(basetype As GBasic.GDeclaration.EDBDriverType) As Boolean
        If basetype <> GBasic.GDeclaration.EDBDriverType.ESQLServer Then
            With GGlobal.Error
                .Class = Me.GetType().Name
                .Method = System.Reflection.MethodBase.GetCurrentMethod().Name
                .Info = "Only implemented on SQL SERVER database"
            End With
            Return False
        End If
        Return True
    End Function

End Class
