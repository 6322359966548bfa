''' <summary>
''' Reads and writes the Partner table, whose rows are keyed by CompanyCode plus Code; SELECT and
''' INSERT use the same ten columns.
''' </summary>
Class GMPartner
    ''' <summary>
    ''' Find builds a SELECT over both key columns and runs it on the given connection. It succeeds
    ''' only when exactly one row comes back. On success that row is copied into Partner. On failure
    ''' Partner is left as it was, and GGlobal.Error gets the class, method name and both key
    ''' values. The result set is closed either way.
    ''' </summary>
    Public Function Find(CompanyCode As GBasic.GBString, Code As GBasic.GBString, mdb As GBasic.GMDB, ByRef Partner As GPartner) As Boolean
        Dim Query As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Dim GSuccess As Boolean

        Query = "SELECT " & GetFieldList()
        Query &= " FROM Partner"
        Query &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        Query &= " AND Code" & Code.VBtoSQLEgal

        GSuccess = mdb.ExecuteQueryWithResult(Query, result, nbr)
        ' The row count matters as well as the query outcome: if the query runs but nbr is 0,
        ' GSuccess becomes False and the error fields are filled, just as for a database error.
        GSuccess = GSuccess And nbr = 1
        '_____________________________________________________________________

        If GSuccess = True Then
            InitWithResult(result, Partner)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value & " " & Code.Value
        End If
        ' result stays Nothing when the query produced no result set, so Close is guarded here.
        If result IsNot Nothing Then result.Close()
        Return GSuccess
    End Function
    ''' <summary>
    ''' Same lookup as above, but always against the shared GGlobal.MDB connection.
    ''' </summary>
    Public Function Find(CompanyCode As GBasic.GBString, Code As GBasic.GBString, ByRef Partner As GPartner) As Boolean
        Return Find(CompanyCode, Code, GGlobal.MDB, Partner)
    End Function
    ''' <summary>
    ''' Returns one new GPartner per row whose CompanyCode matches, read on the given connection. On
    ''' query failure the list is empty and GGlobal.Error gets the class, method and company code.
    ''' When nothing matches the list is also empty, but the error fields are not written.
    ''' </summary>
    Public Function GetAllFromCompany(CompanyCode As GBasic.GBString, mdb As GBasic.GMDB) As List(Of GPartner)
        Dim Query As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim GSuccess As Boolean
        Dim allPartner As New List(Of GPartner)
        Dim Partner As GPartner

        Query = "SELECT " & GetFieldList()
        Query &= " FROM Partner"
        Query &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal

        GSuccess = mdb.ExecuteQueryWithResultNoNbr(Query, result)
        '_____________________________________________________________________

        If GSuccess = True Then
            While result.EOF = False
                ' A fresh object is needed for each row because InitWithResult fills the instance
                ' it is given. Reusing one would make every list entry the same object, holding
                ' the last row.
                Partner = New GPartner
                InitWithResult(result, Partner)
                allPartner.Add(Partner)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value
        End If
        If result IsNot Nothing Then result.Close()
        Return allPartner
    End Function
    ''' <summary>
    ''' Same loop as GetAllFromCompany but with no WHERE clause, so every Partner row is read. On
    ''' failure only Class and Method are written to GGlobal.Error; Info is left as it was.
    ''' </summary>
    Public Function GetAll(mdb As GBasic.GMDB) As List(Of GPartner)
        Dim Query As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim GSuccess As Boolean
        Dim allPartner As New List(Of GPartner)
        Dim Partner As GPartner

        Query = "SELECT " & GetFieldList()
        Query &= " FROM Partner"

        GSuccess = mdb.ExecuteQueryWithResultNoNbr(Query, result)
        '_____________________________________________________________________

        If GSuccess = True Then
            While result.EOF = False
                Partner = New GPartner
                InitWithResult(result, Partner)
                allPartner.Add(Partner)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
        End If
        If result IsNot Nothing Then result.Close()
        Return allPartner
    End Function
    ''' <summary>
    ''' When GCommit is True, the UPDATE runs inside a transaction opened on GGlobal.MDB, and
    ''' EndTransaction receives the outcome. If BeginTransaction fails, no statement runs but
    ''' EndTransaction is still called with False. When GCommit is False, no transaction is opened
    ''' here, so a caller can group several writes. Every non-key column is overwritten from
    ''' Partner. CompanyCode and Code only locate the row and cannot be changed through this method.
    ''' </summary>
    Public Function Update(Partner As GPartner, GCommit As Boolean) As Boolean

        Dim Query As System.Text.StringBuilder
        Dim GSuccess As Boolean
        GSuccess = True
        '_______________________________________________________________________

        If GCommit = True Then
            GSuccess = GGlobal.MDB.BeginTransaction
        End If
        If GSuccess = True Then
            With Partner
                Query = New System.Text.StringBuilder
                Query.Append("UPDATE Partner SET ")
                '1 non clé
                Query.Append("Label=" & .Label.VBtoSQL)
                Query.Append(",UserCompanyCode=" & .UserCompanyCode.VBtoSQL)
                Query.Append(",UserCode=" & .UserCode.VBtoSQL)
                Query.Append(",CashDeskCompanyCode=" & .CashDeskCompanyCode.VBtoSQL)
                Query.Append(",CashDeskCode=" & .CashDeskCode.VBtoSQL)
                Query.Append(",Anonymous_CompanyCode=" & .Anonymous_CompanyCode.VBtoSQL)
                Query.Append(",Anonymous_ContactID=" & .Anonymous_ContactID.VBtoSQL)
                ' Type is concatenated as-is, not passed through VBtoSQL like the other columns,
                ' matching the direct assignment in InitWithResult.
                Query.Append(",Type=" & .Type)

                '2 clefs
                Query.Append(" WHERE CompanyCode" & .CompanyCode.VBtoSQLEgal)
                Query.Append(" AND Code" & .Code.VBtoSQLEgal)
            End With
            GSuccess = GGlobal.MDB.ExecuteQuery(Query.ToString)
        End If
        '_______________________________________________________________________

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        Update = GSuccess
    End Function
    ''' <summary>
    ''' Rewrites only the two Anonymous_ columns and leaves the rest of the row alone. Unlike
    ''' Update, it uses the mdb it is given for the transaction and the statement, so both must be
    ''' the same connection the caller expects.
    ''' </summary>
    Public Function UpdateAnonymousContact(Partner As GPartner, mdb As GBasic.GMDB, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim GSuccess As Boolean
        GSuccess = True
        '_______________________________________________________________________

        If GCommit = True Then
            GSuccess = mdb.BeginTransaction
        End If
        If GSuccess = True Then

            Query = "UPDATE Partner SET "
            '1 non clé
            Query &= "Anonymous_CompanyCode=" & Partner.Anonymous_CompanyCode.VBtoSQL
            Query &= ",Anonymous_ContactID=" & Partner.Anonymous_ContactID.VBtoSQL
            '2 clefs
            Query &= " WHERE CompanyCode" & Partner.CompanyCode.VBtoSQLEgal
            Query &= " AND Code" & Partner.Code.VBtoSQLEgal
            GSuccess = mdb.ExecuteQuery(Query)
        End If
        '_______________________________________________________________________

        If GCommit = True Then
            mdb.EndTransaction(GSuccess)
        End If
        UpdateAnonymousContact = GSuccess
    End Function
    ''' <summary>
    ''' The value list is appended in the same order as the column list. Moving one without the
    ''' other would put values into the wrong columns, for example Label landing in Code.
    ''' Transaction handling is the same as in Update.
    ''' </summary>
    Public Function AddNew(Partner As GPartner, GCommit As Boolean) As Boolean
        Dim Query As System.Text.StringBuilder
        Dim GSuccess As Boolean
        GSuccess = True
        '_______________________________________________________________________

        If GCommit = True Then
            GSuccess = GGlobal.MDB.BeginTransaction
        End If
        If GSuccess = True Then
            With Partner
                Query = New System.Text.StringBuilder
                Query.Append("INSERT INTO Partner(CompanyCode,Code,Label,UserCompanyCode,UserCode,CashDeskCompanyCode,CashDeskCode,Anonymous_CompanyCode,Anonymous_ContactID,Type)")
                Query.Append("VALUES (" & .CompanyCode.VBtoSQL)
                Query.Append("," & .Code.VBtoSQL)
                Query.Append("," & .Label.VBtoSQL)
                Query.Append("," & .UserCompanyCode.VBtoSQL)
                Query.Append("," & .UserCode.VBtoSQL)
                Query.Append("," & .CashDeskCompanyCode.VBtoSQL)
                Query.Append("," & .CashDeskCode.VBtoSQL)
                Query.Append("," & .Anonymous_CompanyCode.VBtoSQL)
                Query.Append("," & .Anonymous_ContactID.VBtoSQL)
                Query.Append("," & .Type)
                Query.Append(")")
            End With
            GSuccess = GGlobal.MDB.ExecuteQuery(Query.ToString)
        End If
        '_______________________________________________________________________

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        AddNew = GSuccess
    End Function

    ''' <summary>
    ''' Only CompanyCode and Code of Partner are used; its other fields do not affect which row is
    ''' removed.
    ''' </summary>
    Public Function Delete(Partner As GPartner, GCommit As Boolean) As Boolean
        '__________________________________________
        Dim Query As String
        Dim GSuccess As Boolean
        '__________________________________________

        GSuccess = True
        If GCommit = True Then
            GSuccess = GGlobal.MDB.BeginTransaction
        End If
        '________________________________________

        If GSuccess = True Then
            Query = "DELETE FROM Partner"

            With Partner

                Query = Query & " WHERE CompanyCode" & .CompanyCode.VBtoSQLEgal
                Query = Query & " AND Code" & .Code.VBtoSQLEgal

            End With
            GSuccess = GGlobal.MDB.ExecuteQuery(Query)
        End If


        '-------------------------------------------------------------------------

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        Delete = GSuccess
    End Function

    ''' <summary>
    ''' Shared by every SELECT here. InitWithResult reads columns by name, so each name it reads
    ''' must appear in this list.
    ''' </summary>
    Private Function GetFieldList() As String
        GetFieldList = "CompanyCode,Code,Label,UserCompanyCode,UserCode,CashDeskCompanyCode,CashDeskCode,Anonymous_CompanyCode,Anonymous_ContactID,Type"
    End Function
    ''' <summary>
    ''' Copies the current row without moving the cursor, so the loops call MoveNext after it.
    ''' GBString members convert their column value through SQLToVB; Type takes the raw column
    ''' value.
    ''' </summary>
    Private Sub InitWithResult(result As GBasic.GMDBResultSet, ByRef Partner As GPartner)
        '________________________________________________________________________________

        With Partner
            '1 clef primaire
            .CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
            .Code.SQLToVB(result.rdoColumns("Code").Value)
            '2 non clefs
            .Label.SQLToVB(result.rdoColumns("Label").Value)
            .UserCompanyCode.SQLToVB(result.rdoColumns("UserCompanyCode").Value)
            .UserCode.SQLToVB(result.rdoColumns("UserCode").Value)
            .CashDeskCompanyCode.SQLToVB(result.rdoColumns("CashDeskCompanyCode").Value)
            .CashDeskCode.SQLToVB(result.rdoColumns("CashDeskCode").Value)
            .Anonymous_CompanyCode.SQLToVB(result.rdoColumns("Anonymous_CompanyCode").Value)
            .Anonymous_ContactID.SQLToVB(result.rdoColumns("Anonymous_ContactID").Value)
            .Type = result.rdoColumns("Type").Value
        End With
        '________________________________________________________________________________

    End Sub
End Class
