''' <summary>
''' Reads and writes rows of the 370WebCashDesk table, keyed by CompanyCode, ContractorId and
''' CashDeskId. Queries list columns from GetFieldList, and InitWithResult maps them back by the
''' same names, so a column change touches GetFieldList, InitWithResult, AddNew and Update together.
''' Find succeeds only on exactly one row. Shorter overloads pass CashDeskId -1 and GGlobal.MDB,
''' with ACDomain becoming ContractorId, and a failed Find records class, method and keys in
''' GGlobal.Error. Writes use GGlobal.MDB, and when GCommit is True each write is wrapped in its own
''' transaction, ended with its result.
''' </summary>
Public Class GM370WebCashDesk
    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ACDomain As Integer, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Return Find(CompanyCode, ACDomain, -1, GGlobal.MDB, WebCashDesk)
    End Function

    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ACDomain As Integer, ByVal CashDeskId As Integer, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Return Find(CompanyCode, ACDomain, CashDeskId, GGlobal.MDB, WebCashDesk)
    End Function

    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ContractorId As Integer, ByVal CashDeskId As Integer, ByVal mdb As GBasic.GMDB, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Dim req As String
        Dim res As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Dim bRet As Boolean

        req = "SELECT " & GetFieldList()
        req += " FROM [370WebCashDesk]"
        req += " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        req += " AND ContractorId=" & ContractorId
        req += " AND CashDeskId=" & CashDeskId

        bRet = mdb.ExecuteQueryWithResult(req, res, nbr) And (nbr = 1)
        If bRet Then
            InitWithResult(res, mdb.BaseType, WebCashDesk)
        Else
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContractorId.ToString
        End If
        If res IsNot Nothing Then res.Close()
        Return bRet
    End Function


    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ACDomain As Integer, ByVal CashDeskNumber As GBasic.GBString, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Return Find(CompanyCode, ACDomain, -1, GGlobal.MDB, CashDeskNumber, WebCashDesk)
    End Function

    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ACDomain As Integer, ByVal CashDeskId As Integer, ByVal CashDeskNumber As GBasic.GBString, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Return Find(CompanyCode, ACDomain, CashDeskId, GGlobal.MDB, CashDeskNumber, WebCashDesk)
    End Function

    Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal ContractorId As Integer, ByVal CashDeskId As Integer, ByVal mdb As GBasic.GMDB, ByVal CashDeskNumber As GBasic.GBString, ByRef WebCashDesk As G370WebCashDesk) As Boolean
        Dim req As String
        Dim res As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        Dim bRet As Boolean

        req = "SELECT " & GetFieldList()
        req += " FROM [370WebCashDesk]"
        req += " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        req += " AND ContractorId=" & ContractorId
        req += " AND CashDeskId=" & CashDeskId
        req += " AND TicketSellerId" & CashDeskNumber.VBtoSQLEgal

        bRet = mdb.ExecuteQueryWithResult(req, res, nbr) And (nbr = 1)
        If bRet Then
            InitWithResult(res, mdb.BaseType, WebCashDesk)
        Else
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value & " " & ContractorId.ToString
        End If
        If res IsNot Nothing Then res.Close()
        Return bRet
    End Function

    Public Function DeleteAllFromCompany(ByVal CompanyCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Dim req As String
        Dim bRet As Boolean = True

        '   STEP: 0   START TRANSACTION
        If GCommit Then
            bRet = GGlobal.MDB.BeginTransaction
        End If

        '   STEP : DELETE
        If bRet Then
            req = "DELETE FROM [370WebCashDesk]"
            req += " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
            bRet = GGlobal.MDB.ExecuteQuery(req)
        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(bRet)
        End If

        Return bRet
    End Function

    Public Function GetWebCashDesks(ByVal mdb As GBasic.GMDB, ByVal CompanyCode As GBasic.GBString) As GCollectionG370WebCashDesk
        Dim res As GBasic.GMDBResultSet = Nothing
        Dim col As New GCollectionG370WebCashDesk
        Dim req As String
        Dim bRet As Boolean

        req = "SELECT " & GetFieldList()
        req += " FROM [370WebCashDesk]"
        req += " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal

        bRet = mdb.ExecuteQueryWithResultNoNbr(req, res)
        If bRet Then
            Do While Not res.EOF
                Dim WebCashDesk As New G370WebCashDesk
                InitWithResult(res, mdb.BaseType, WebCashDesk)
                col.Add(WebCashDesk)
                res.MoveNext()
            Loop
        Else
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
        End If
        If res IsNot Nothing Then res.Close()
        Return col
    End Function

    Public Function Update(ByVal WebCashDesk As G370WebCashDesk, ByVal GCommit As Boolean) As Boolean
        Dim req As String
        Dim bRet As Boolean = True

        '   STEP: 0   START TRANSACTION
        If GCommit Then
            bRet = GGlobal.MDB.BeginTransaction
        End If

        '   STEP : UPDATE
        If bRet Then
            req = "UPDATE [370WebCashDesk] SET ClientID=" & WebCashDesk.ClientID.VBtoSQL
            req += ",UserName=" & WebCashDesk.UserName.VBtoSQL
            req += ",Password=" & WebCashDesk.Password.VBtoSQL
            req += ",TicketSellerId=" & WebCashDesk.TicketSellerId.VBtoSQL
            req += ",TicketSellerName=" & WebCashDesk.TicketSellerName.VBtoSQL
            req += ",PointOfSaleName=" & WebCashDesk.PointOfSaleName.VBtoSQL
            req += " WHERE CompanyCode" & WebCashDesk.CompanyCode.VBtoSQLEgal
            req += " AND ContractorId=" & WebCashDesk.ContractorId
            req += " AND CashDeskId=" & WebCashDesk.CashDeskId.ToString
            bRet = GGlobal.MDB.ExecuteQuery(req)
        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(bRet)
        End If

        Return bRet
    End Function

    Public Function AddNew(ByVal WebCashDesk As G370WebCashDesk, ByVal GCommit As Boolean) As Boolean
        Dim req As String
        Dim bRet As Boolean = True

        '   STEP: 0   START TRANSACTION
        If GCommit Then
            bRet = GGlobal.MDB.BeginTransaction
        End If

        '   STEP : INSERT
        If bRet Then
            req = "INSERT INTO [370WebCashDesk](" & GetFieldList() & ")"
            req += "VALUES (" & WebCashDesk.CompanyCode.VBtoSQL
            req += "," & WebCashDesk.ContractorId.ToString
            req += "," & WebCashDesk.CashDeskId.ToString
            req += "," & WebCashDesk.ClientID.VBtoSQL
            req += "," & WebCashDesk.UserName.VBtoSQL
            req += "," & WebCashDesk.Password.VBtoSQL
            req += "," & WebCashDesk.TicketSellerId.VBtoSQL
            req += "," & WebCashDesk.TicketSellerName.VBtoSQL
            req += "," & WebCashDesk.PointOfSaleName.VBtoSQL
            req += ")"
            bRet = GGlobal.MDB.ExecuteQuery(req)
        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(bRet)
        End If

        Return bRet
    End Function

    Private Function GetFieldList() As String
        Return "CompanyCode,ContractorId,CashDeskId,ClientID,UserName,Password,TicketSellerId,TicketSellerName,PointOfSaleName"
    End Function

    Private Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, ByVal BaseType As GBasic.GDeclaration.EDBDriverType, ByRef WebCashDesk As G370WebCashDesk)
        With WebCashDesk
            .CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
            .ContractorId = CInt(result.rdoColumns("ContractorId").Value)
            .CashDeskId = CInt(result.rdoColumns("CashDeskId").Value)
            .ClientID.SQLToVB(result.rdoColumns("ClientID").Value)
            .UserName.SQLToVB(result.rdoColumns("UserName").Value)
            .Password.SQLToVB(result.rdoColumns("Password").Value)
            .TicketSellerId.SQLToVB(result.rdoColumns("TicketSellerId").Value)
            .TicketSellerName.SQLToVB(result.rdoColumns("TicketSellerName").Value)
            .PointOfSaleName.SQLToVB(result.rdoColumns("PointOfSaleName").Value)
        End With
    End Sub
End Class
