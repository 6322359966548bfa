' Manages rows of the Contract table, keyed by CompanyCode and Code. Find loads one contract into
' an object the caller supplies. GetAllFromCompany and GetAll both go through GetAllInternal, with
' Nothing meaning no company filter. Update, AddNew and Delete build SQL and run it on
' GGlobal.MDB, opening and closing their own transaction only when GCommit is True. Every read
' fills objects through InitWithResult, whose columns come from GetFieldList.
Imports GBasic
Imports GData
Friend Class GMContract
    '--------------------
    'FIND
    '--------------------
    Public Function Find(ByVal CompanyCode As GBString, ByVal Code As GBString, ByRef Contract As GContract) As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldList()
        sSQL &= " FROM Contract"
        sSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        sSQL &= " AND Code" & Code.VBtoSQLEgal
        Dim nbr As Integer
        Dim bResult As Boolean = GGlobal.MDB.ExecuteQueryWithResult(sSQL, result, nbr)
        bResult = bResult And nbr = 1
        If bResult Then
            InitWithResult(result, Contract)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            ' Both key parts are logged so the failing pair can be identified.
            GGlobal.Error.Info = CompanyCode.Value & " " & Code.Value
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    '--------------------
    'GetAllFromCompany
    '--------------------
    Public Function GetAllFromCompany(ByVal CompanyCode As GBString, ByVal mdb As GMDB, ByRef Contracts As GCollectionGContract) As Boolean
        Return GetAllInternal(CompanyCode, mdb, Contracts)
    End Function
    '--------------------
    'GetAll
    '--------------------
    Public Function GetAll(ByVal mdb As GMDB, ByRef Contracts As GCollectionGContract) As Boolean
        Return GetAllInternal(Nothing, mdb, Contracts)
    End Function
    ''' <summary>
    ''' Contracts is always replaced with a new collection before the query, so the caller never
    ''' sees entries left from an earlier call, even when the query fails.
    ''' </summary>
    Private Function GetAllInternal(ByVal CompanyCode As GBString, ByVal mdb As GMDB, ByRef Contracts As GCollectionGContract) As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        Contracts = New GCollectionGContract

        sSQL = "SELECT " & GetFieldList()
        sSQL &= " FROM Contract"
        ' Nothing (from GetAll) drops the WHERE clause, so every company's contracts are read.
        If CompanyCode IsNot Nothing Then
            sSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        End If
        Dim nbr As Integer
        Dim bResult As Boolean = mdb.ExecuteQueryWithResult(sSQL, result, nbr)
        ' Zero rows counts as failure. A company with no contracts returns False with an empty
        ' collection, and GGlobal.Error.Info holds the company code, or "All" when no company was
        ' given.
        bResult = bResult And nbr > 0
        If bResult Then
            Do While Not result.EOF
                ' A new GContract is made on each pass, so each entry in the collection is a
                ' separate object rather than one reused instance.
                Dim Contract As New GContract
                InitWithResult(result, Contract)
                Contracts.Add(Contract)
                result.MoveNext()
            Loop
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            If CompanyCode IsNot Nothing Then
                GGlobal.Error.Info = CompanyCode.Value
            Else
                GGlobal.Error.Info = "All"
            End If
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    '--------------------
    'UPDATE
    '--------------------
    Public Function Update(ByVal Contract As GContract, ByVal GCommit As Boolean) As Boolean
        Dim sSQL As String

        Dim bResult As Boolean = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction

        If bResult Then
            sSQL = "UPDATE Contract SET Label=" & Contract.Label.VBtoSQL
            sSQL &= ",CashDeskModelCompanyCode=" & Contract.CashDeskModelCompanyCode.VBtoSQL
            sSQL &= ",CashDeskModelCode=" & Contract.CashDeskModelCode.VBtoSQL
            sSQL &= " WHERE CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
            sSQL &= " AND Code" & Contract.Code.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    '--------------------
    'ADDNEW
    '--------------------
    Public Function AddNew(ByVal Contract As GContract, ByVal GCommit As Boolean) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean = True

        If GCommit Then bResult = GGlobal.MDB.BeginTransaction

        If bResult Then
            ' The values below follow this column order: the key pair first, then Label, then the
            ' two cash desk model fields.
            sSQL = "INSERT INTO Contract(CompanyCode,Code,Label,CashDeskModelCompanyCode,CashDeskModelCode)"
            sSQL &= "VALUES (" & Contract.CompanyCode.VBtoSQL
            sSQL &= "," & Contract.Code.VBtoSQL
            sSQL &= "," & Contract.Label.VBtoSQL
            sSQL &= "," & Contract.CashDeskModelCompanyCode.VBtoSQL
            sSQL &= "," & Contract.CashDeskModelCode.VBtoSQL
            sSQL &= ")"
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    '--------------------
    'DELETE
    '--------------------
    Public Function Delete(ByVal Contract As GContract, ByVal GCommit As Boolean) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "DELETE FROM Contract"
            sSQL &= " WHERE CompanyCode" & Contract.CompanyCode.VBtoSQLEgal
            sSQL &= " AND Code" & Contract.Code.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    '--------------------
    ' GetFieldList
    '--------------------
    Private Function GetFieldList() As String
        Return "CompanyCode,Code,Label,CashDeskModelCompanyCode,CashDeskModelCode"
    End Function
    '--------------------
    ' InitWithResult
    '--------------------
    Private Sub InitWithResult(ByVal result As GMDBResultSet, ByVal Contract As GContract)
        Contract.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
        Contract.Code.SQLToVB(result.rdoColumns("Code").Value)
        Contract.Label.SQLToVB(result.rdoColumns("Label").Value)
        Contract.CashDeskModelCompanyCode.SQLToVB(result.rdoColumns("CashDeskModelCompanyCode").Value)
        Contract.CashDeskModelCode.SQLToVB(result.rdoColumns("CashDeskModelCode").Value)
    End Sub

End Class
