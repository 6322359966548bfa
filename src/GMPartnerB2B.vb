''' <summary>
''' Reads and writes PartnerB2B rows, which link a partner (Partner_CompanyCode, Partner_Code) to a
''' contract customer pair and a TicketSellerID. Reads build a SELECT from GetFieldList and copy
''' each row into a GPartnerB2B through InitWithResult. Writes build a single UPDATE, INSERT or
''' DELETE, wrapped in a GGlobal.MDB transaction when GCommit is True and passed to EndTransaction
''' with the outcome. Find locates a row by partner plus TicketSellerID. Update and the four-key
''' Delete locate it by partner plus contract customer. Failed reads fill GGlobal.Error with class,
''' method and key values.
''' </summary>
Class GMPartnerB2B
    ''' <summary>
    ''' Succeeds only if exactly one row matches the partner keys and TicketSellerID on the given
    ''' connection. For example, if two contract customers share the same seller for this partner,
    ''' nbr is 2, so the method returns False and PartnerB2B is not filled.
    ''' </summary>
    Public Function Find(mdb As GBasic.GMDB, Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, TicketSellerID As GBasic.GBString, ByRef PartnerB2B As GPartnerB2B) As Boolean
        Dim Query As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Dim GSuccess As Boolean

        Query = "SELECT " & GetFieldList()
        Query &= " FROM PartnerB2B"
        Query &= " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        Query &= " AND Partner_Code" & Partner_Code.VBtoSQLEgal
        Query &= " AND TicketSellerID" & TicketSellerID.VBtoSQLEgal

        GSuccess = mdb.ExecuteQueryWithResult(Query, result, nbr)
        GSuccess = GSuccess And nbr = 1
        '_____________________________________________________________________

        If GSuccess = True Then
            InitWithResult(result, PartnerB2B)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value & " " & TicketSellerID.Value
        End If
        If result IsNot Nothing Then result.Close()
        Return GSuccess
    End Function
    ''' <summary>
    ''' Appends matching rows to the caller's collection without clearing it, so the collection must
    ''' already exist and may keep earlier entries. The query runs on GGlobal.MDB. At least one row
    ''' is required: with none, the method returns False, sets the error fields and adds nothing.
    ''' </summary>
    Public Function GetPartners(Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, ByRef PartnerB2Bs As GCollectionGPartnerB2B) As Boolean
        Dim Query As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Dim GSuccess As Boolean

        Query = "SELECT " & GetFieldList()
        Query &= " FROM PartnerB2B"
        Query &= " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
        Query &= " AND Partner_Code" & Partner_Code.VBtoSQLEgal

        GSuccess = GGlobal.MDB.ExecuteQueryWithResult(Query, result, nbr)
        ' Zero rows is treated as failure here, unlike Partner's GetAllFromCompany, which just
        ' returns an empty list.
        GSuccess = GSuccess And nbr > 0
        '_____________________________________________________________________

        If GSuccess = True Then
            While result.EOF = False
                Dim PartnerB2B As New GPartnerB2B
                InitWithResult(result, PartnerB2B)
                PartnerB2Bs.Add(PartnerB2B)
                result.MoveNext()
            End While
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = Partner_CompanyCode.Value & " " & Partner_Code.Value
        End If
        If result IsNot Nothing Then result.Close()
        Return GSuccess
    End Function
    ''' <summary>
    ''' TicketSellerID is the only column set. The row is located by the two partner keys and the
    ''' two contract customer keys read from PartnerB2B.
    ''' </summary>
    Public Function Update(PartnerB2B As GPartnerB2B, GCommit As Boolean) As Boolean

        Dim Query As String
        Dim GSuccess As Boolean
        GSuccess = True
        '_______________________________________________________________________

        If GCommit = True Then
            GSuccess = GGlobal.MDB.BeginTransaction
        End If
        If GSuccess = True Then
            With PartnerB2B

                Query = "UPDATE PartnerB2B SET "
                '1 non clé
                Query &= "TicketSellerID=" & .TicketSellerID.VBtoSQL

                '4 clefs
                Query &= " WHERE Partner_CompanyCode" & .Partner_CompanyCode.VBtoSQLEgal
                Query &= " AND Partner_Code" & .Partner_Code.VBtoSQLEgal
                Query &= " AND ContractCustomer_CompanyCode" & .ContracCustomer_CompanyCode.VBtoSQLEgal
                Query &= " AND ContractCustomer_Code" & .ContractCustomer_Code.VBtoSQLEgal

            End With
            GSuccess = GGlobal.MDB.ExecuteQuery(Query)
        End If
        '_______________________________________________________________________

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        Update = GSuccess
    End Function
    ''' <summary>
    ''' Inserts one link row. The value order must follow the five-column list, with
    ''' ContracCustomer_CompanyCode supplying the ContractCustomer_CompanyCode column.
    ''' </summary>
    Public Function AddNew(PartnerB2B As GPartnerB2B, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim GSuccess As Boolean
        GSuccess = True
        '_______________________________________________________________________

        If GCommit = True Then
            GSuccess = GGlobal.MDB.BeginTransaction
        End If
        If GSuccess = True Then
            With PartnerB2B

                Query = "INSERT INTO PartnerB2B(Partner_CompanyCode,Partner_Code,ContractCustomer_CompanyCode,ContractCustomer_Code,TicketSellerID)"
                Query &= "VALUES (" & .Partner_CompanyCode.VBtoSQL
                Query &= "," & .Partner_Code.VBtoSQL
                Query &= "," & .ContracCustomer_CompanyCode.VBtoSQL
                Query &= "," & .ContractCustomer_Code.VBtoSQL
                Query &= "," & .TicketSellerID.VBtoSQL
                Query &= ")"
            End With
            GSuccess = GGlobal.MDB.ExecuteQuery(Query)
        End If
        '_______________________________________________________________________

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        AddNew = GSuccess
    End Function
    ''' <summary>
    ''' Removes the single link identified by the four partner and contract customer keys;
    ''' TicketSellerID is not part of the condition.
    ''' </summary>
    Public Function Delete(PartnerB2B As GPartnerB2B, GCommit As Boolean) As Boolean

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
            Query = "DELETE FROM PartnerB2B"

            With PartnerB2B
                Query &= " WHERE Partner_CompanyCode" & .Partner_CompanyCode.VBtoSQLEgal
                Query &= " AND Partner_Code" & .Partner_Code.VBtoSQLEgal
                Query &= " AND ContractCustomer_CompanyCode" & .ContracCustomer_CompanyCode.VBtoSQLEgal
                Query &= " AND ContractCustomer_Code" & .ContractCustomer_Code.VBtoSQLEgal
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
    ''' Removes every link of one partner, whatever its contract customer or seller. When no rows
    ''' match, the result still comes only from ExecuteQuery.
    ''' </summary>
    Public Function Delete(Partner_CompanyCode As GBasic.GBString, Partner_Code As GBasic.GBString, GCommit As Boolean) As Boolean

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
            Query = "DELETE FROM PartnerB2B"

            Query &= " WHERE Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
            Query &= " AND Partner_Code" & Partner_Code.VBtoSQLEgal
            GSuccess = GGlobal.MDB.ExecuteQuery(Query)
        End If


        '-------------------------------------------------------------------------

        If GCommit = True Then
            GGlobal.MDB.EndTransaction(GSuccess)
        End If
        Delete = GSuccess
    End Function
    ''' <summary>
    ''' Column list used by both SELECTs; every column InitWithResult reads by name must be listed
    ''' here.
    ''' </summary>
    Private Function GetFieldList() As String
        GetFieldList = "Partner_CompanyCode,Partner_Code,ContractCustomer_CompanyCode,ContractCustomer_Code,TicketSellerID"
    End Function
    ''' <summary>
    ''' Fills PartnerB2B from the current row without advancing the cursor. The
    ''' ContractCustomer_CompanyCode column is read into the member ContracCustomer_CompanyCode.
    ''' </summary>
    Private Sub InitWithResult(result As GBasic.GMDBResultSet, ByRef PartnerB2B As GPartnerB2B)
        '________________________________________________________________________________

        With PartnerB2B
            '4  clefs primaires
            .Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
            .Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
            .ContracCustomer_CompanyCode.SQLToVB(result.rdoColumns("ContractCustomer_CompanyCode").Value)
            .ContractCustomer_Code.SQLToVB(result.rdoColumns("ContractCustomer_Code").Value)
            '1 non clefs
            .TicketSellerID.SQLToVB(result.rdoColumns("TicketSellerID").Value)
        End With
        '________________________________________________________________________________

    End Sub
End Class
