' Maps orders to and from the [Order] table and deletes them together with their dependent rows.
' Reads select the GetFieldList columns from [Order] aliased as O and pass the current row to
' InitWithResult, which fills a GOrder by column name. Writes run the order through TruncateFields
' before the UPDATE or INSERT text is built. AddNew, DeleteOrder and DeleteAll begin a transaction
' when GCommit is set, and those three plus Update end it with their final success flag. A second
' region sums order-item amounts per confirmation number into IntegrationOrder objects.
Imports GBasic
Imports GDeclaration
Friend Class GMOrder


    ''' <summary>
    ''' Loads one order by InternalRef from the first returned row. False covers both a failed query
    ''' and an empty result. In either case GGlobal.Error receives the class name, the method name
    ''' and the reference searched for.
    ''' </summary>
    Public Function Find(InternalRef As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef Order As FendeVo.GOrder) As Boolean
        Dim SQL As String
        Dim RS As GBasic.GMDBResultSet = Nothing
        SQL = "SELECT " & GetFieldList()
        SQL = SQL & " FROM [Order] as O"
        SQL = SQL & " WHERE O.InternalRef" & InternalRef.VBtoSQLEgal
        Dim NbrOfRows As Integer
        ' The query must succeed and return at least one row; with zero rows InitWithResult is
        ' skipped, because it reads the current row.
        Find = mdb.ExecuteQueryWithResult(SQL, RS, NbrOfRows) And NbrOfRows > 0
        If Find Then
            InitWithResult(RS, Order)
        Else
            ' GetCurrentMethod.Name gives Find for every overload, so only the format of Info
            ' tells them apart.
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = InternalRef.Value
        End If
        If RS IsNot Nothing Then RS.Close()
    End Function

    ''' <summary>
    ''' Takes the four key parts from a GPartnerContract and queries through the shared GGlobal.MDB
    ''' connection.
    ''' </summary>
    Public Function Find(ByVal partnerContract As GPartnerContract, ByVal orderID As GBasic.GBString, ByRef Order As FendeVo.GOrder) As Boolean
        Return Find(partnerContract.Partner_CompanyCode, partnerContract.Partner_Code, partnerContract.Contract_CompanyCode, partnerContract.Contract_Code, orderID, GGlobal.MDB, Order)
    End Function

    ''' <summary>
    ''' Finds an order by OrderID within one partner and contract by matching all four key columns.
    ''' OrderID gets an explicit = while the key columns take their comparison from VBtoSQLEgal. As
    ''' with the InternalRef lookup, False means either a query failure or no match, and only the
    ''' first row is loaded.
    ''' </summary>
    Public Function Find(ByVal partner_CompanyCode As GBasic.GBString, ByVal partner_Code As GBasic.GBString, ByVal contract_CompanyCode As GBasic.GBString, ByVal contract_Code As GBasic.GBString, ByVal orderID As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef Order As FendeVo.GOrder) As Boolean
        Dim SQL As String
        Dim RS As GBasic.GMDBResultSet = Nothing
        SQL = "SELECT " & GetFieldList()
        SQL = SQL & " FROM [Order] as O"
        SQL = SQL & " WHERE O.OrderID=" & orderID.VBtoSQL
        SQL = SQL & " AND O.Partner_CompanyCode" & partner_CompanyCode.VBtoSQLEgal
        SQL = SQL & " AND O.Partner_Code" & partner_Code.VBtoSQLEgal
        SQL = SQL & " AND O.Contract_CompanyCode" & contract_CompanyCode.VBtoSQLEgal
        SQL = SQL & " AND O.Contract_Code" & contract_Code.VBtoSQLEgal
        Dim NbrOfRows As Integer
        Find = mdb.ExecuteQueryWithResult(SQL, RS, NbrOfRows)
        Find = Find And NbrOfRows > 0
        If Find Then
            InitWithResult(RS, Order)
        Else
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            ' For example, OrderID 123 with partner C1/P1 and contract C1/K9 gives "123; C1-P1;
            ' C1-K9".
            GGlobal.Error.Info = String.Format("{0}; {1}-{2}; {3}-{4}", orderID.Value, partner_CompanyCode.Value, partner_Code.Value, contract_CompanyCode.Value, contract_Code.Value)
        End If
        If RS IsNot Nothing Then RS.Close()
    End Function

    ''' <summary>
    ''' Find The first order with orderID
    ''' </summary>
    Public Function FindFirstByOrderId(ByVal partnerCompanyCode As String, ByVal partnerCode As String, ByVal contractCompanyCode As String, ByVal contractCode As String, ByVal orderID As String, ByVal mdb As GBasic.GMDB, ByRef order As FendeVo.GOrder) As Boolean
        Dim SQL As String
        Dim RS As GBasic.GMDBResultSet = Nothing
        SQL = "SELECT " & GetFieldList()
        SQL = SQL & " FROM [Order] as O"
        SQL = SQL & " WHERE O.OrderID=" & GBasic.GBString.VBtoSQL(orderID)
        SQL = SQL & " AND O.Partner_CompanyCode" & GBasic.GBString.VBtoSQLEgal(partnerCompanyCode)
        SQL = SQL & " AND O.Partner_Code" & GBasic.GBString.VBtoSQLEgal(partnerCode)
        SQL = SQL & " AND O.Contract_CompanyCode" & GBasic.GBString.VBtoSQLEgal(contractCompanyCode)
        SQL = SQL & " AND O.Contract_Code" & GBasic.GBString.VBtoSQLEgal(contractCode)

        Try
            ' Cleared first so that a failed or empty lookup never hands back the caller's
            ' previous object.
            order = Nothing
            Dim nbrOfRows As Integer
            If mdb.ExecuteQueryWithResult(SQL, RS, nbrOfRows) = False Then
                GGlobal.Error.Class = Me.GetType().Name
                GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
                GGlobal.Error.Info = String.Format("{0}; {1}-{2}; {3}-{4}", orderID, partnerCompanyCode, partnerCode, contractCompanyCode, contractCode)
                Return False
            End If

            If nbrOfRows > 0 Then
                order = New GOrder()
                InitWithResult(RS, order)
            End If

            Return True
        Finally

            ' Closes the result set on every exit, including the early Return False and any
            ' exception raised while loading the row.
            If RS IsNot Nothing Then RS.Close()
        End Try

    End Function

    ''' <summary>
    ''' Checks whether any order references the partner by selecting InternalRef for its company
    ''' code and code and testing the row count. Because a failed query also yields True, True alone
    ''' does not prove that orders exist. The failure is recorded in GGlobal.Error with "companyCode
    ''' code" as Info.
    ''' </summary>
    Public Function Exist(ByVal Partner As FendeVo.GPartner) As Boolean

        Dim SQL As String
        Dim RS As GBasic.GMDBResultSet = Nothing

        SQL = "SELECT InternalRef FROM [Order]"
        SQL = SQL & " WHERE Partner_CompanyCode=" & Partner.CompanyCode.VBtoSQL
        SQL = SQL & " AND Partner_Code=" & Partner.Code.VBtoSQL

        Dim NbrOfRows As Integer
        Exist = GGlobal.MDB.ExecuteQueryWithResult(SQL, RS, NbrOfRows)
        If Exist = True Then
            Exist = (NbrOfRows > 0)
        Else
            ' Impossible to check, consider the result as true
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = String.Concat(Partner.CompanyCode.Value, " ", Partner.Code.Value)
            Exist = True
        End If
        If Not RS Is Nothing Then RS.Close()


    End Function

    ''' <summary>
    ''' Performs the same check as the partner overload, keyed on the contract's company code and
    ''' code; a failed query again returns True.
    ''' </summary>
    Public Function Exist(ByVal Contract As FendeVo.GContract) As Boolean

        Dim SQL As String
        Dim RS As GBasic.GMDBResultSet = Nothing

        SQL = "SELECT InternalRef FROM [Order]"
        SQL = SQL & " WHERE Contract_CompanyCode=" & Contract.CompanyCode.VBtoSQL
        SQL = SQL & " AND Contract_Code=" & Contract.Code.VBtoSQL

        Dim NbrOfRows As Integer
        Exist = GGlobal.MDB.ExecuteQueryWithResult(SQL, RS, NbrOfRows)
        If Exist = True Then
            Exist = (NbrOfRows > 0)
        Else
            ' Impossible to check, consider the result as true
            GGlobal.Error.Class = Me.GetType().Name
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = String.Concat(Contract.CompanyCode.Value, " ", Contract.Code.Value)
            Exist = True
        End If
        If Not RS Is Nothing Then RS.Close()


    End Function

    ''' <summary>
    ''' Rewrites every listed column of the row whose InternalRef matches, on the shared GGlobal.MDB
    ''' connection. InsertDate and InternalRef are not in the SET list, so the insert timestamp
    ''' written by AddNew is kept. Returns the ExecuteQuery result, which is also passed to
    ''' EndTransaction when GCommit is set.
    ''' </summary>
    Public Function Update(ByVal Order As FendeVo.GOrder, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Update = True
        If Update = True Then
            TruncateFields(Order)
            SQL = "UPDATE [Order] SET Partner_CompanyCode=" & Order.Partner_CompanyCode.VBtoSQL
            SQL = SQL & ",Partner_Code=" & Order.Partner_Code.VBtoSQL
            SQL = SQL & ",Contract_CompanyCode=" & Order.Contract_CompanyCode.VBtoSQL
            SQL = SQL & ",Contract_Code=" & Order.Contract_Code.VBtoSQL
            SQL = SQL & ",Contact_CompanyCode=" & Order.Contact_CompanyCode.VBtoSQL
            SQL = SQL & ",Contact_ContactID=" & Order.Contact_ContactID.VBtoSQL
            SQL = SQL & ",TicketSellerID=" & Order.TicketSellerID.VBtoSQL
            SQL = SQL & ",TicketSellerName=" & Order.TicketSellerName.VBtoSQL
            SQL = SQL & ",VoucherNumber=" & Order.VoucherNumber.VBtoSQL
            SQL = SQL & ",PaymentTransactionCode=" & Order.PaymentTransactionCode.VBtoSQL
            SQL = SQL & ",OrderDate=" & Order.OrderDate.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
            SQL = SQL & ",AccountingDate=" & Order.AccountingDate.DateVBtoSQL(GGlobal.MDB.BaseType)

            SQL = SQL & ",OrderID=" & Order.OrderID.VBtoSQL
            SQL = SQL & ",CanceledOrderId=" & Order.CanceledOrderId.VBtoSQL
            SQL = SQL & ",ConfirmationNumber=" & Order.ConfirmationNumber.VBtoSQL
            SQL = SQL & ",DeliveryMode=" & Order.DeliveryMode
            SQL = SQL & " WHERE InternalRef" & Order.InternalRef.VBtoSQLEgal
            Update = GGlobal.MDB.ExecuteQuery(SQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(Update)
    End Function

    ''' <summary>
    ''' Inserts a new order row, using the current local time taken on entry as InsertDate rather
    ''' than a value from the order. When InternalRef is empty, a reference is generated and stored
    ''' on the passed order first, so afterwards Order.InternalRef holds the key that was written.
    ''' With GCommit, a failed BeginTransaction skips the insert and returns False.
    ''' </summary>
    Public Function AddNew(ByRef Order As FendeVo.GOrder, ByVal mdb As GBasic.GMDB, ByVal GCommit As Boolean) As Boolean
        Dim SQL As String
        Dim insertDate As New GBasic.GBDate
        insertDate.Value = DateAndTime.Now
        AddNew = True
        If Order.InternalRef.Value = "" Then
            ' The reference is the trimmed OrderID, a hyphen and
            ' GGlobal.GBasicGBGlobal_definst.GB.InternalRef; for example, OrderID " A12 " gives
            ' "A12-" followed by that value. The lock is on an interned string literal, so it
            ' serialises this block against any other SyncLock on that same string.
            SyncLock ("GB.InternalRef")
                Order.mvarInternalRef.Value = Trim(Order.OrderID.Value) & "-" & GGlobal.GBasicGBGlobal_definst.GB.InternalRef
            End SyncLock
        End If

        If GCommit Then AddNew = mdb.BeginTransaction()
        If AddNew Then
            TruncateFields(Order)

            SQL = "INSERT INTO [Order] (Partner_CompanyCode,Partner_Code,Contract_CompanyCode,Contract_Code,InternalRef"
            SQL = SQL & ",CanceledOrderId,Contact_CompanyCode,Contact_ContactID,TicketSellerID,TicketSellerName"
            SQL = SQL & ",OrderDate,AccountingDate,InsertDate,OrderID,PaymentTransactionCode,VoucherNumber,ConfirmationNumber,DeliveryMode)"
            SQL = SQL & " VALUES (" & Order.Partner_CompanyCode.VBtoSQL
            SQL = SQL & "," & Order.Partner_Code.VBtoSQL
            SQL = SQL & "," & Order.Contract_CompanyCode.VBtoSQL
            SQL = SQL & "," & Order.Contract_Code.VBtoSQL
            SQL = SQL & "," & Order.InternalRef.VBtoSQL
            SQL = SQL & "," & Order.CanceledOrderId.VBtoSQL
            SQL = SQL & "," & Order.Contact_CompanyCode.VBtoSQL
            SQL = SQL & "," & Order.Contact_ContactID.VBtoSQL
            SQL = SQL & "," & Order.TicketSellerID.VBtoSQL
            SQL = SQL & "," & Order.TicketSellerName.VBtoSQL
            SQL = SQL & "," & Order.OrderDate.DateTimeVBtoSQL(mdb.BaseType)
            SQL = SQL & "," & Order.AccountingDate.DateVBtoSQL(mdb.BaseType)
            SQL = SQL & "," & insertDate.DateTimeVBtoSQL(mdb.BaseType)           ' D InsertDATE
            SQL = SQL & "," & Order.OrderID.VBtoSQL
            SQL = SQL & "," & Order.PaymentTransactionCode.VBtoSQL
            SQL = SQL & "," & Order.VoucherNumber.VBtoSQL
            SQL = SQL & "," & Order.ConfirmationNumber.VBtoSQL
            SQL = SQL & "," & Order.DeliveryMode
            SQL = SQL & ")"

            AddNew = mdb.ExecuteQuery(SQL)
        End If
        If GCommit Then mdb.EndTransaction(AddNew)
    End Function

    ''' <summary>
    ''' Deletes one order and its dependent rows, children first: ticket-item attributes, order-item
    ''' attributes, order attributes, ticket items, order items, then the order. Each child delete
    ''' finds its targets through a subquery on [Order], so the order row must survive until last;
    ''' removing it first would empty every subquery and leave the children in place. Each step runs
    ''' only if the previous one succeeded. AuditLog rows are not touched here.
    ''' </summary>
    Public Function DeleteOrder(ByVal OrderInternalRef As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Dim tmpSQL As String
        DeleteOrder = True
        If GCommit Then DeleteOrder = GGlobal.MDB.BeginTransaction()

        If DeleteOrder Then
            tmpSQL = "DELETE FROM TicketItemAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal & ")"
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteOrder Then
            tmpSQL = "DELETE FROM OrderItemAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal & ")"
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteOrder Then
            tmpSQL = "DELETE FROM OrderAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal & ")"
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteOrder Then
            tmpSQL = "DELETE FROM TicketItem"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal & ")"
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteOrder Then
            tmpSQL = "DELETE FROM OrderItem"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal & ")"
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteOrder Then
            tmpSQL = "DELETE FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE InternalRef" & OrderInternalRef.VBtoSQLEgal
            DeleteOrder = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If GCommit Then GGlobal.MDB.EndTransaction(DeleteOrder)
    End Function

    ''' <summary>
    ''' Runs the same child-first cascade as DeleteOrder, but for every order whose
    ''' Partner_CompanyCode matches. It then deletes the company's AuditLog rows once the orders are
    ''' gone. A failure at any step skips all later deletes, and with GCommit the chain shares one
    ''' transaction ended with the final flag.
    ''' </summary>
    Public Function DeleteAll(ByVal CompanyCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Dim tmpSQL As String
        DeleteAll = True
        If GCommit Then DeleteAll = GGlobal.MDB.BeginTransaction()

        If DeleteAll Then
            tmpSQL = "DELETE FROM TicketItemAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal & ")"
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM OrderItemAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal & ")"
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM OrderAttribute"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal & ")"
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM TicketItem"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal & ")"
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM OrderItem"
            tmpSQL = tmpSQL & " WHERE Order_InternalRef IN ("
            tmpSQL = tmpSQL & "   SELECT InternalRef FROM [Order]"
            tmpSQL = tmpSQL & "   WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal & ")"
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM [Order] WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If DeleteAll Then
            tmpSQL = "DELETE FROM AuditLog WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
            DeleteAll = GGlobal.MDB.ExecuteQuery(tmpSQL)
        End If

        If GCommit Then GGlobal.MDB.EndTransaction(DeleteAll)
    End Function

    ''' <summary>
    ''' Columns carry the O. alias, so every query using this list must alias [Order] as O;
    ''' InitWithResult reads the same columns back by bare name.
    ''' </summary>
    Friend Function GetFieldList() As String
        Return "O.Partner_CompanyCode,O.Partner_Code,O.Contract_CompanyCode,O.Contract_Code,O.InternalRef" & _
                ",O.CanceledOrderId,O.Contact_CompanyCode,O.Contact_ContactID,O.TicketSellerID,O.TicketSellerName" & _
                ",O.OrderDate,O.AccountingDate,O.InsertDate,O.OrderID,O.PaymentTransactionCode,O.VoucherNumber,O.ConfirmationNumber,O.DeliveryMode"
    End Function

    ''' <summary>
    ''' Copies the current row into Order field by field through each field's SQLToVB, while
    ''' DeliveryMode is assigned directly from the column value. The caller positions and closes the
    ''' result set, and the row must contain every column named in GetFieldList.
    ''' </summary>
    Friend Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, ByRef Order As FendeVo.GOrder)
        With Order
            '-- Get The Data 

            .Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
            .Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
            .Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
            .Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
            .InternalRef.SQLToVB(result.rdoColumns("InternalRef").Value)

            .Contact_CompanyCode.SQLToVB(result.rdoColumns("Contact_CompanyCode").Value)
            .Contact_ContactID.SQLToVB(result.rdoColumns("Contact_ContactID").Value)

            .TicketSellerID.SQLToVB(result.rdoColumns("TicketSellerID").Value)
            .TicketSellerName.SQLToVB(result.rdoColumns("TicketSellerName").Value)

            .OrderDate.SQLToVB(result.rdoColumns("OrderDate").Value)
            .AccountingDate.SQLToVB(result.rdoColumns("AccountingDate").Value)
            .InsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)

            .PaymentTransactionCode.SQLToVB(result.rdoColumns("PaymentTransactionCode").Value)
            .VoucherNumber.SQLToVB(result.rdoColumns("VoucherNumber").Value)

            .OrderID.SQLToVB(result.rdoColumns("OrderID").Value)
            .CanceledOrderId.SQLToVB(result.rdoColumns("CanceledOrderId").Value)
            .ConfirmationNumber.SQLToVB(result.rdoColumns("ConfirmationNumber").Value)
            .DeliveryMode = result.rdoColumns("DeliveryMode").Value

        End With
    End Sub

    ''' <summary>
    ''' Hands the seller ID (50), seller name, payment code and voucher (64 each), and confirmation
    ''' number (32) to GGlobal.TruncateString, and OrderDate to TruncateDate, before Update and
    ''' AddNew build their SQL; other fields are not capped here.
    ''' </summary>
    Private Sub TruncateFields(ByVal obj As GOrder)
        With obj

            GGlobal.TruncateString(.TicketSellerID.Value, 50)
            GGlobal.TruncateString(.TicketSellerName.Value, 64)
            GGlobal.TruncateString(.PaymentTransactionCode.Value, 64)
            GGlobal.TruncateString(.VoucherNumber.Value, 64)

            GGlobal.TruncateString(.ConfirmationNumber.Value, 32)
            GGlobal.TruncateDate(.OrderDate.Value)

        End With
    End Sub

#Region "GetIntegration"
    ''' <summary>
    ''' Sums TicketPrice times Quantity over the order items of a partner company's orders within
    ''' the accounting-date window, producing one IntegrationOrder per ConfirmationNumber and
    ''' AccountingDate pair. For example, items at 10 × 2 and 5 × 1 under one confirmation and date
    ''' give a single entry of 25. Returns Nothing when the query fails and an empty list when it
    ''' succeeds with no rows.
    ''' </summary>
    Public Function GetIntegratedOrder(ByVal companyCode As GBasic.GBString, ByVal startDate As GBasic.GBDate, ByVal endDate As GBasic.GBDate, ByVal mdb As GBasic.GMDB) As System.Collections.Generic.List(Of IntegrationOrder)
        Dim sql As String
        Dim rs As GBasic.GMDBResultSet = Nothing

        sql = "select sum(OrderItem.TicketPrice * OrderItem.Quantity) as Amount,[Order].ConfirmationNumber, [Order].AccountingDate"
        sql = sql & " FROM OrderItem INNER JOIN [Order] ON OrderItem.Order_InternalRef = [Order].InternalRef"
        ' The lower bound is formatted as a date and the upper bound with its time, so the time
        ' part held in endDate decides where the window closes.
        sql = sql & " WHERE [Order].AccountingDate >= " & startDate.DateVBtoSQL(mdb.BaseType)
        sql = sql & " AND  [Order].AccountingDate <= " & endDate.DateTimeVBtoSQL(mdb.BaseType)
        sql = sql & " AND [Order].Partner_CompanyCode" & companyCode.VBtoSQLEgal
        sql = sql & " GROUP BY [Order].ConfirmationNumber, [Order].AccountingDate"
        Dim nbrOfRows As Integer

        If mdb.ExecuteQueryWithResult(sql, rs, nbrOfRows) Then
            Dim results As New System.Collections.Generic.List(Of IntegrationOrder)
            Do While Not rs.EOF
                Dim order As New IntegrationOrder
                order.AccountingDate.SQLToVB(rs.rdoColumns("AccountingDate").Value)
                order.ConfirmationNumber.SQLToVB(rs.rdoColumns("ConfirmationNumber").Value)
                order.TotalAmount = rs.rdoColumns("Amount").Value
                results.Add(order)
                rs.MoveNext()
            Loop
            ' Closed here because this path returns before the shared close below.
            rs.Close()
            Return results
        End If
        If Not rs Is Nothing Then rs.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same query on the shared FendeVo.GGlobal.MDB connection.
    ''' </summary>
    Public Function GetIntegratedOrder(ByVal companyCode As GBasic.GBString, ByVal startDate As GBasic.GBDate, ByVal endDate As GBasic.GBDate) As System.Collections.Generic.List(Of IntegrationOrder)
        Return GetIntegratedOrder(companyCode, startDate, endDate, FendeVo.GGlobal.MDB)
    End Function
#End Region

End Class
''' <summary>
''' Holds one aggregated row from GetIntegratedOrder. The wrapper fields start as fresh instances so
''' SQLToVB can be called on them at once; the second constructor replaces them with wrappers built
''' from plain values.
''' </summary>
Public Class IntegrationOrder
    Public AccountingDate As New GBasic.GBDate()
    Public ConfirmationNumber As New GBasic.GBString()
    Public TotalAmount As Decimal = 0

    Public Sub New()
    End Sub

    Public Sub New(ByVal accDate As DateTime, ByVal confirmNumber As String, ByVal amount As Decimal)
        AccountingDate = New GBasic.GBDate(accDate)
        ConfirmationNumber = New GBasic.GBString(confirmNumber)
        TotalAmount = amount
    End Sub
End Class
