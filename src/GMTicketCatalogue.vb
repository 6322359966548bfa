' Stores ticket catalogues keyed by partner company, partner code, contract company and contract
' code. Every public method first passes the driver type through CheckDatabaseType, which turns
' away the DBFile driver, and then builds one SQL statement by concatenation. Find reads one row
' into the caller's GTicketCatalogue through InitWithResult and records the key in GGlobal.Error
' on a miss. AddNew stamps the insert time, and the Delete overloads remove rows by full key, by
' contract, by partner, or when the row has no match in PartnerContract. Each write follows the
' GCommit pattern: open a transaction, run the statement, then pass the outcome to EndTransaction.
Imports GBasic
Imports System.Reflection.MethodBase

Friend Class GMTicketCatalogue

    Public Function Find(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString, ByRef TicketCatalogue As GTicketCatalogue) As Boolean
        ' Runs the lookup against the shared MDB connection.
        Return Find(Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code, MDB, TicketCatalogue)
    End Function

    Public Function Find(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString, ByVal mdb As GMDB, ByRef TicketCatalogue As GTicketCatalogue) As Boolean
        Dim rs As GMDBResultSet = Nothing
        Dim SQL As String
        Dim found As Boolean

        If Not CheckDatabaseType(mdb.BaseType) Then Return False
        SQL = "SELECT " & GetFieldList()
        SQL = SQL & " FROM TicketCatalogue"
        SQL = SQL & " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        SQL = SQL & " AND Partner_Code" & Partner_Code.VBtoSQLEgal
        SQL = SQL & " AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal
        SQL = SQL & " AND Contract_Code" & Contract_Code.VBtoSQLEgal
        ' A failed query and an empty result both count as not found; only the first matching row
        ' is read.
        found = mdb.ExecuteQueryWithResultNoNbr(SQL, rs)
        found = found AndAlso Not rs.EOF
        If found Then
            InitWithResult(rs, mdb.BaseType, TicketCatalogue)
        Else
            ' On a miss, the error record names this class and method and lists the four key
            ' values separated by spaces; for example, C1, P1, C1 and K7 give "C1 P1 C1 K7".
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = GetCurrentMethod().Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value & " " & Contract_CompanyCode.Value & " " & Contract_Code.Value
        End If

        ' The result set is closed on both the found and the not-found path, whenever the query
        ' assigned one.
        If rs IsNot Nothing Then rs.Close()
        CollectGarbage()
        Return found
    End Function

    Public Function AddNew(ByVal TicketCatalogue As GTicketCatalogue, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean
        Dim insertDate As New GBDate

        ' The driver check reads GGlobal.MDB, while the statement below runs on MDB.
        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return False

        ' The insert time comes from the local clock at call time and is written through
        ' LongDateTimeVBtoSQL, which receives the driver type.
        insertDate.Value = Now
        ok = True
        ' With GCommit this method owns the transaction; without it, the INSERT runs inside
        ' whatever the caller has opened.
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "INSERT INTO TicketCatalogue(Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,InsertDate,Catalogue)"
            SQL = SQL & "VALUES (" & TicketCatalogue.Partner_CompanyCode.VBtoSQL
            SQL = SQL & "," & TicketCatalogue.Partner_Code.VBtoSQL
            SQL = SQL & "," & TicketCatalogue.Contract_CompanyCode.VBtoSQL
            SQL = SQL & "," & TicketCatalogue.Contract_Code.VBtoSQL
            SQL = SQL & "," & insertDate.LongDateTimeVBtoSQL(MDB.BaseType)
            SQL = SQL & "," & TicketCatalogue.Catalogue.VBtoSQL
            SQL = SQL & ")"
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    Public Function Delete(ByVal TicketCatalogue As GTicketCatalogue, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean = True

        ' On a DBFile database the delete is skipped and reported as success, whereas Find and
        ' AddNew return False there.
        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return True
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "DELETE FROM TicketCatalogue"
            SQL = SQL & " WHERE Partner_CompanyCode" & TicketCatalogue.Partner_CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Partner_Code" & TicketCatalogue.Partner_Code.VBtoSQLEgal
            SQL = SQL & " AND Contract_CompanyCode" & TicketCatalogue.Contract_CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Contract_Code" & TicketCatalogue.Contract_Code.VBtoSQLEgal
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    ''' <summary>
    ''' Does the same delete as the GTicketCatalogue overload, but takes the key as four separate
    ''' values.
    ''' </summary>
    Public Function Delete(ByVal Partner_CompanyCode As GBString, ByVal Partner_Code As GBString, ByVal Contract_CompanyCode As GBString, ByVal Contract_Code As GBString, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean = True

        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return True
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "DELETE FROM TicketCatalogue"
            SQL = SQL & " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Partner_Code" & Partner_Code.VBtoSQLEgal
            SQL = SQL & " AND Contract_CompanyCode" & Contract_CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Contract_Code" & Contract_Code.VBtoSQLEgal
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    ''' <summary>
    ''' Removes every catalogue of the contract, whatever the partner.
    ''' </summary>
    Public Function Delete(ByVal Contract As GContract, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean = True

        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return True
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "DELETE FROM TicketCatalogue"
            SQL = SQL & " WHERE Contract_CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Contract_Code" & Contract.Code.VBtoSQLEgal
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    ''' <summary>
    ''' Removes every catalogue of the partner, across all of its contracts.
    ''' </summary>
    Public Function Delete(ByVal Partner As GPartner, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean = True

        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return True
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "DELETE FROM TicketCatalogue"
            SQL = SQL & " WHERE Partner_CompanyCode" & Partner.CompanyCode.VBtoSQLEgal
            SQL = SQL & " AND Partner_Code" & Partner.Code.VBtoSQLEgal
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    ''' <summary>
    ''' Removes catalogues whose four-part key has no matching PartnerContract row; for example, a
    ''' catalogue for partner P1 and contract K7 survives only while PartnerContract holds the same
    ''' partner company, P1, contract company and K7.
    ''' </summary>
    Public Function DeleteTicketCatalogueUnlinked(ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim ok As Boolean = True

        If Not CheckDatabaseType(GGlobal.MDB.BaseType) Then Return True
        If GCommit Then ok = MDB.BeginTransaction()

        If ok Then
            SQL = "DELETE FROM TicketCatalogue "
            SQL = SQL & " WHERE NOT EXISTS"
            SQL = SQL & " (SELECT Partner_CompanyCode, Partner_Code,"
            SQL = SQL & " Contract_CompanyCode, Contract_Code from PartnerContract as W"
            SQL = SQL & " WHERE TicketCatalogue.Partner_CompanyCode = W.Partner_CompanyCode"
            SQL = SQL & " AND TicketCatalogue.Partner_Code = W.Partner_Code"
            SQL = SQL & " AND TicketCatalogue.Contract_CompanyCode = W.Contract_CompanyCode"
            ' The correlated subquery must match all four columns; a row that matches only the
            ' partner or only the contract is still deleted.
            SQL = SQL & " AND TicketCatalogue.Contract_Code = W.Contract_Code)"
            ok = MDB.ExecuteQuery(SQL)
        End If

        If GCommit Then MDB.EndTransaction(ok)
        Return ok
    End Function

    Private Function GetFieldList() As String
        Return "Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,InsertDate,Catalogue"
    End Function

    ''' <summary>
    ''' Each column is converted by the target's own SQLToVB; InsertDate is written through the
    ''' mvarInsertDate field directly.
    ''' </summary>
    Private Sub InitWithResult(ByVal result As GMDBResultSet, ByVal BaseType As GBasic.GDeclaration.EDBDriverType, ByRef TicketCatalogue As GTicketCatalogue)
        TicketCatalogue.Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
        TicketCatalogue.Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
        TicketCatalogue.Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
        TicketCatalogue.Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
        TicketCatalogue.mvarInsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)
        TicketCatalogue.Catalogue.SQLToVB(result.rdoColumns("Catalogue").Value)
    End Sub

    ''' <summary>
    ''' Every driver except DBFile passes. On DBFile the method fills the shared error with a fixed
    ''' message, code 0, this class's name and CheckDatabaseType as the method, then returns False.
    ''' </summary>
    Private Function CheckDatabaseType(ByVal basetype As GBasic.GDeclaration.EDBDriverType) As Boolean
        If basetype = GBasic.GDeclaration.EDBDriverType.DBFile Then
            GBasicGBGlobal_definst.GB.Error.InitWithString("Only implemented on SQL SERVER database", 0, Me.GetType.Name, GetCurrentMethod().Name)
            Return False
        End If
        Return True
    End Function

End Class
