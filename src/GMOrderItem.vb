' Reads and writes order items and their ticket items through a GMDB connection by building SQL
' text with string concatenation. Reads select a fixed column list with the alias OI or TI
' (GetOrderItemFieldList, GetTicketItemFieldList) and map each row by column name
' (InitOrderItemWithResult, InitTicketItemWithResult), so each list and its reader must stay in
' step. Several lookups join the Order table to limit results to one partner's company code and
' code. Writers first shorten text fields with TruncateFields. They then wrap their single
' statement in a transaction only when GCommit is True. Success is reported as a Boolean, objects
' come back through ByRef arguments, and several failing lookups record class, method and key in
' the shared GGlobal.Error.
Imports System.Reflection
Imports FendeVo.GGlobal
Imports GBasic
Imports GBasic.GMDB

''' <summary>
''' The class has no fields. Its methods use only their arguments, the GGlobal.MDB connection in the
''' two places that name it, GGlobal.MOrder and GGlobal.Error, so one instance can serve any number
''' of calls.
''' </summary>
Friend Class GMOrderItem
    ''' <summary>
    ''' Loads the items of the same order whose MainOrderItemID equals this item's OrderItemID, that
    ''' is, its sub-items. items is set to Nothing first, so a failed query leaves Nothing. On
    ''' success it is always a new list, empty when no row matched, which differs from
    ''' GetAllMainOrderItems.
    ''' </summary>
    Public Function FindSubOrderItemsOfItem(orderItem As GOrderItem, mdb As GMDB, ByRef items As List(Of GOrderItem)) As Boolean
        Dim rows As Integer
        Dim query As String
        Dim results As GMDBResultSet = Nothing

        query = "SELECT " & GetOrderItemFieldList()
        query = query & " FROM OrderItem as OI"
        ' Matching Order_InternalRef as well as MainOrderItemID keeps out items of other orders
        ' that carry the same main item id.
        query = query & " WHERE OI.Order_InternalRef" & orderItem.Order_InternalRef.VBtoSQLEgal
        query = query & " AND OI.MainOrderItemID" & orderItem.OrderItemID.VBtoSQLEgal
        Try
            items = Nothing
            If Not mdb.ExecuteQueryWithResult(query, results, rows) Then
                Return False
            End If
            items = New List(Of GOrderItem)
            While Not results.EOF
                Dim item As New GOrderItem
                InitOrderItemWithResult(results, mdb.BaseType, item)
                items.Add(item)
                results.MoveNext()
            End While
            Return True
        Finally
            ' Closing in Finally releases the result set even when InitOrderItemWithResult throws
            ' mid-loop. The null-conditional call covers a query that never produced one.
            results?.Close()
        End Try
    End Function

    ''' <summary>
    ''' Main items are the rows stored with MainOrderItemID "0"; sub-items carry their parent's
    ''' OrderItemID there. orderItems stays Nothing both after a failed query and when there are
    ''' zero rows, so only the return value tells the two apart: it is False only for a failed
    ''' query.
    ''' </summary>
    Public Function GetAllMainOrderItems(order As GOrder, mdb As GMDB, ByRef orderItems As List(Of GOrderItem)) As Boolean
        Dim rows As Integer
        Dim query As String
        Dim results As GMDBResultSet = Nothing

        query = "SELECT " & GetOrderItemFieldList()
        query = query & " FROM OrderItem as OI"
        query = query & " WHERE OI.Order_InternalRef" & order.InternalRef.VBtoSQLEgal
        ' The literal "0" is wrapped in a GBString so it goes through the same VBtoSQLEgal
        ' comparison as the other keys.
        query = query & " AND OI.MainOrderItemID" & New GBString("0").VBtoSQLEgal
        Try
            orderItems = Nothing
            If Not mdb.ExecuteQueryWithResult(query, results, rows) Then
                Return False
            End If
            ' Rows decides whether the list is created at all, so an order without main items
            ' returns True with orderItems still Nothing.
            If rows > 0 Then
                orderItems = New List(Of GOrderItem)
                While Not results.EOF
                    Dim orderItem As New GOrderItem
                    InitOrderItemWithResult(results, mdb.BaseType, orderItem)
                    orderItems.Add(orderItem)
                    results.MoveNext()
                End While
            End If
            Return True
        Finally
            results?.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one order item and its order by item id, accepting it only when the order belongs to
    ''' the given partner. Both outputs are reset to Nothing and are created only when exactly one
    ''' row matches. Zero or several rows still return True with both outputs Nothing, so callers
    ''' must test them. Only a failed query returns False and records error details.
    ''' </summary>
    Public Function GetOrderItemData(partnerCode As String, partnerCompanyCode As String, orderItemID As String, mdb As GMDB, ByRef order As GOrder, ByRef orderItem As GOrderItem) As Boolean
        Dim Rows As Integer
        Dim query As String
        Dim results As GMDBResultSet
        results = Nothing
        ' The order's columns come from GGlobal.MOrder.GetFieldList and sit in the same row as the
        ' item's, so a single query fills both objects.
        query = "SELECT " & GetOrderItemFieldList() & "," & GGlobal.MOrder.GetFieldList()
        ' Order and OrderItem both have Contact_CompanyCode and Contact_ContactID. These aliases
        ' give each table's pair its own name in the joined row.
        query = query & ",O.Contact_CompanyCode as ContCompany, O.Contact_ContactID as ContactID"
        query = query & ",OI.Contact_CompanyCode as OIContCompany, OI.Contact_ContactID as OIContactID"
        query = query & " FROM OrderItem as OI, [Order] as O"
        query = query & " WHERE OI.OrderItemID" & GBString.VBtoSQLEgal(orderItemID)
        query = query & " AND O.InternalRef=OI.Order_InternalRef"
        query = query & " AND O.Partner_CompanyCode" & GBString.VBtoSQLEgal(partnerCompanyCode)
        query = query & " AND O.Partner_Code" & GBString.VBtoSQLEgal(partnerCode)
        Try
            order = Nothing
            orderItem = Nothing
            If Not mdb.ExecuteQueryWithResult(query, results, Rows) Then
                GGlobal.Error.Class = Me.GetType.Name
                GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
                ' For partner company "01", code "ABC" and item "7", Info becomes "01-ABC
                ' OrderItemID=7".
                GGlobal.Error.Info = String.Format("{0}-{1} OrderItemID={2}", partnerCompanyCode, partnerCode, orderItemID)
                Return False
            End If
            If Rows = 1 Then
                order = New GOrder
                orderItem = New GOrderItem
                ' These two fills read contact columns by their plain names. The four aliased
                ' reads below overwrite those values, so they must stay after both fills to decide
                ' the final contacts of the order and of the item.
                InitOrderItemWithResult(results, mdb.BaseType, orderItem)
                GGlobal.MOrder.InitWithResult(results, order)
                order.Contact_CompanyCode.SQLToVB(results.rdoColumns("ContCompany").Value)
                order.Contact_ContactID.SQLToVB(results.rdoColumns("ContactID").Value)
                orderItem.Contact_CompanyCode.SQLToVB(results.rdoColumns("OIContCompany").Value)
                orderItem.Contact_ContactID.SQLToVB(results.rdoColumns("OIContactID").Value)
            End If
            GetOrderItemData = True
        Finally
            If Not (results Is Nothing) Then
                results.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload that runs on the shared GGlobal.MDB connection.
    ''' </summary>
    Public Function GetAllOrderItemsFromOrder(Order_InternalRef As GBString, ByRef OrderItems As GCollectionGOrderItem) As Boolean
        Return GetAllOrderItemsFromOrder(Order_InternalRef, GGlobal.MDB, OrderItems)
    End Function

    ''' <summary>
    ''' Appends every item of an order to the caller's collection, with each main item followed by
    ''' its sub-items. OrderItems must already exist; it is neither created nor cleared here. An
    ''' order with no rows counts as failure: Result is False, the order reference is recorded in
    ''' GGlobal.Error and nothing is added.
    ''' </summary>
    Public Function GetAllOrderItemsFromOrder(Order_InternalRef As GBString, mdb As GMDB, ByRef OrderItems As GCollectionGOrderItem) As Boolean

        Dim Result As Boolean
        Dim Query As String
        Dim Results As GMDBResultSet
        Dim objOrderItem As GOrderItem
        Dim Rows As Integer

        Dim OrderItemList As SortedDictionary(Of String, GOrderItem)
        Dim objKey As String

        Results = Nothing

        'Busca os produtos (ordem principal)
        Query = "SELECT " & GetOrderItemFieldList()
        Query = Query & " FROM OrderItem as OI"
        Query = Query & " WHERE OI.Order_InternalRef" & Order_InternalRef.VBtoSQLEgal
        ' This ORDER BY does not decide the final order, because the rows are re-sorted by key in
        ' the SortedDictionary below.
        Query = Query & " ORDER BY MainOrderItemID"

        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows)
        Result = Result And Rows > 0

        ' Ordinal comparison sorts keys by character code. Main item "12" gets key "12-0" and its
        ' sub-item "15" gets "12-15". '0' sorts before '1', so for digit ids the main item comes
        ' first. '-' sorts before digits, so "12-…" precedes "120-0". Ids compare as text, not
        ' numbers, so "10-0" sorts before "9-0".
        OrderItemList = New SortedDictionary(Of String, GOrderItem)(StringComparer.Ordinal)

        If Result Then

            While Not Results.EOF

                objOrderItem = New GOrderItem
                InitOrderItemWithResult(Results, mdb.BaseType, objOrderItem)
                If objOrderItem.MainOrderItemID.Value = "0" Then
                    objKey = objOrderItem.OrderItemID.Value & "-0"
                Else
                    objKey = objOrderItem.MainOrderItemID.Value & "-" & objOrderItem.OrderItemID.Value
                End If
                ' Indexer assignment replaces instead of throwing, so when two rows yield the same
                ' key only the later row is kept.
                OrderItemList(objKey) = objOrderItem

                Results.MoveNext()

            End While

        Else

            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = Order_InternalRef.Value

        End If

        ' Items reach the collection in key order, each passed with its OrderItemID as the key
        ' argument.
        If Result Then
            For Each objOrderItem In OrderItemList.Values
                OrderItems.Add(objOrderItem, objOrderItem.OrderItemID.Value, Nothing, Nothing)
            Next
        End If

        If Not (Results Is Nothing) Then
            Results.Close()
        End If

        GetAllOrderItemsFromOrder = Result

    End Function

    ''' <summary>
    ''' Finds the order item that owns the ticket with the given permission serial number, limited
    ''' to one operation type and to the partner's orders. orderItem must be an existing instance,
    ''' and it is filled only when exactly one row matches. No row or several rows return False,
    ''' with the serial number in GGlobal.Error.Info.
    ''' </summary>
    Public Function GetOrderItemFromPermission(partner As GPartner, permissionSerialNumber As GBasic.GBString, operationType As GDeclaration.EOperationType, mdb As GMDB, ByRef orderItem As GOrderItem) As Boolean
        Dim Query As String
        Dim Rows As Integer
        Dim Result As Boolean
        Dim Results As GMDBResultSet
        Results = Nothing
        Query = "SELECT " & GetOrderItemFieldList()
        Query = Query & " FROM OrderItem as OI, [Order] as O, [TicketItem] as TI"
        Query = Query & " WHERE TI.PermissionSerialNumber" & permissionSerialNumber.VBtoSQLEgal
        Query = Query & " AND OI.Order_InternalRef=TI.Order_InternalRef"
        Query = Query & " AND OI.OrderItemId=TI.OrderItemId"
        ' The enum is concatenated as its number, which matches how AddNewOrderItem writes
        ' OperationType.
        Query = Query & " AND OI.OperationType=" & operationType
        Query = Query & " AND O.InternalRef=OI.Order_InternalRef"
        Query = Query & " AND O.Partner_CompanyCode" & partner.CompanyCode.VBtoSQLEgal
        Query = Query & " AND O.Partner_Code" & partner.Code.VBtoSQLEgal
        ' And evaluates both sides, so a successful query that returns 0 or 2+ rows is still
        ' treated as failure.
        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows) And Rows = 1
        If Result Then
            InitOrderItemWithResult(Results, mdb.BaseType, orderItem)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = permissionSerialNumber.Value
        End If
        If Not (Results Is Nothing) Then
            Results.Close()
        End If
        GetOrderItemFromPermission = Result
    End Function

    ''' <summary>
    ''' Same pattern keyed by item id. The Order join limits the search to the partner's orders, an
    ''' existing orderItem is filled only for exactly one row, and anything else returns False with
    ''' the id in GGlobal.Error.Info.
    ''' </summary>
    Public Function GetOrderItem(partner As GPartner, orderItemId As GBasic.GBString, mdb As GMDB, ByRef orderItem As GOrderItem) As Boolean
        Dim Query As String
        Dim Rows As Integer
        Dim Result As Boolean
        Dim Results As GMDBResultSet
        Results = Nothing
        Query = "SELECT " & GetOrderItemFieldList()
        Query = Query & " FROM OrderItem as OI, [Order] as O"
        Query = Query & " WHERE OI.OrderItemId" & orderItemId.VBtoSQLEgal
        Query = Query & " AND O.InternalRef=OI.Order_InternalRef"
        Query = Query & " AND O.Partner_CompanyCode" & partner.CompanyCode.VBtoSQLEgal
        Query = Query & " AND O.Partner_Code" & partner.Code.VBtoSQLEgal
        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows) And Rows = 1
        If Result Then
            InitOrderItemWithResult(Results, mdb.BaseType, orderItem)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = orderItemId.Value
        End If
        If Not (Results Is Nothing) Then
            Results.Close()
        End If
        GetOrderItem = Result
    End Function

    ''' <summary>
    ''' Adds quantity to the stored CanceledQuantity in SQL instead of overwriting it: a stored 2
    ''' plus quantity 3 gives 5, and a negative quantity lowers it. The join to Order limits the
    ''' update to items of the partner's orders. With GCommit False no transaction call is made
    ''' here, so the caller manages it.
    ''' </summary>
    Public Function SetCancelationData(partner As GPartner, orderItemId As GBasic.GBString, quantity As Integer, mdb As GMDB, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim Result As Boolean = True
        If GCommit Then
            ' If BeginTransaction fails, the update is skipped, yet EndTransaction below is still
            ' called with False.
            Result = mdb.BeginTransaction()
        End If
        If Result Then
            ' quantity is an Integer and is appended as unquoted text.
            Query = "UPDATE [OrderItem] SET [OrderItem].CanceledQuantity = [OrderItem].CanceledQuantity +" & quantity
            Query = Query & " FROM [OrderItem], [Order]"
            Query = Query & " WHERE [OrderItem].OrderItemID" & orderItemId.VBtoSQLEgal
            Query = Query & " AND [Order].InternalRef = [OrderItem].Order_InternalRef"
            Query = Query & " AND [Order].Partner_CompanyCode" & partner.CompanyCode.VBtoSQLEgal
            Query = Query & " AND [Order].Partner_Code" & partner.Code.VBtoSQLEgal
            Result = mdb.ExecuteQuery(Query)
        End If
        If GCommit Then
            mdb.EndTransaction(Result)
        End If
        SetCancelationData = Result
    End Function

    ''' <summary>
    ''' Overload keyed by ticket id. It sets the ticket's IsCanceled to true when the ticket's order
    ''' item belongs to one of the partner's orders. Transactions are handled as in the quantity
    ''' overload.
    ''' </summary>
    Public Function SetCancelationData(partner As GPartner, TicketItemId As GBasic.GBString, mdb As GMDB, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim Result As Boolean = True
        If GCommit Then
            Result = mdb.BeginTransaction()
        End If
        If Result Then
            ' The boolean literal is formatted for mdb.BaseType, the same way UpdateTicketItem and
            ' AddNewTicketItem write IsCanceled.
            Query = "UPDATE [TicketItem] SET [TicketItem].IsCanceled=" & New GBasic.GBBoolean(True).VBtoSQL(mdb.BaseType)
            ' The target TicketItem is tied to OrderItem and Order through this FROM clause and
            ' the conditions below, so the partner check passes through both tables.
            Query = Query & " FROM [OrderItem], [Order]"
            Query = Query & " WHERE [TicketItem].TicketItemId" & TicketItemId.VBtoSQLEgal
            Query = Query & " AND [OrderItem].OrderItemId = [TicketItem].OrderItemId"
            Query = Query & " AND [OrderItem].Order_InternalRef = [TicketItem].Order_InternalRef"
            Query = Query & " AND [Order].InternalRef = [OrderItem].Order_InternalRef"
            Query = Query & " AND [Order].Partner_CompanyCode" & partner.CompanyCode.VBtoSQLEgal
            Query = Query & " AND [Order].Partner_Code" & partner.Code.VBtoSQLEgal
            Result = mdb.ExecuteQuery(Query)
        End If
        If GCommit Then
            mdb.EndTransaction(Result)
        End If
        SetCancelationData = Result
    End Function

    ''' <summary>
    ''' Rewrites every data column of the row keyed by Order_InternalRef and OrderItemID. The two
    ''' key columns are never changed, and unlike SetCancelationData no partner check is made.
    ''' GCommit controls the transaction as in the other writers.
    ''' </summary>
    Public Function UpdateOrderItem(OrderItem As GOrderItem, mdb As GMDB, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim Result As Boolean = True
        ' The TruncateFields limits (for example ErrorMessage 64, CurrencyCode 5) are applied
        ' before any transaction is started.
        TruncateFields(OrderItem)
        If GCommit Then
            Result = mdb.BeginTransaction()
        End If
        If Result Then
            Query = "UPDATE OrderItem SET Contact_ContactID=" & OrderItem.Contact_ContactID.VBtoSQL
            Query = Query & ",Contact_CompanyCode=" & OrderItem.Contact_CompanyCode.VBtoSQL
            Query = Query & ",ProductID=" & OrderItem.ProductID.VBtoSQL
            Query = Query & ",ConsumerCategoryID=" & OrderItem.ConsumerCategoryID.VBtoSQL
            Query = Query & ",PriceCategoryID=" & OrderItem.PriceCategoryID.VBtoSQL
            Query = Query & ",MainOrderItemID=" & OrderItem.MainOrderItemID.VBtoSQL
            ' Dates and booleans are formatted with mdb.BaseType; plain strings use VBtoSQL
            ' without it.
            Query = Query & ",ValidityStartDate=" & OrderItem.ValidityStartDate.DateVBtoSQL(mdb.BaseType)
            Query = Query & ",TicketPrice=" & OrderItem.TicketPrice.VBtoSQL
            ' Quantity, CanceledQuantity, ErrorCode and the enum fields are appended as unquoted
            ' numbers.
            Query = Query & ",Quantity=" & OrderItem.Quantity
            Query = Query & ",CurrencyCode=" & OrderItem.CurrencyCode.VBtoSQL
            Query = Query & ",IsDepotTicket=" & OrderItem.IsDepotTicket.VBtoSQL(mdb.BaseType)
            Query = Query & ",OrderType=" & OrderItem.OrderType
            Query = Query & ",OperationType=" & OrderItem.OperationType
            Query = Query & ",CanceledQuantity=" & OrderItem.CanceledQuantity
            Query = Query & ",ErrorCode=" & OrderItem.ErrorCode
            Query = Query & ",ErrorMessage=" & OrderItem.ErrorMessage.VBtoSQL
            Query = Query & ",IntegrationStatus=" & OrderItem.IntegrationStatus
            Query = Query & ",OrderItemType=" & OrderItem.OrderItemType
            Query = Query & ",ReservationNumber=" & OrderItem.ReservationNumber.VBtoSQL
            ' The WHERE uses both keys, so an item id is matched only within its own order.
            Query = Query & " WHERE Order_InternalRef" & OrderItem.Order_InternalRef.VBtoSQLEgal
            Query = Query & " AND OrderItemID" & OrderItem.OrderItemID.VBtoSQLEgal
            Result = mdb.ExecuteQuery(Query)
        End If
        If GCommit Then
            mdb.EndTransaction(Result)
        End If
        UpdateOrderItem = Result
    End Function

    ''' <summary>
    ''' Writes only IntegrationStatus for the row keyed by order reference and item id, leaving
    ''' every other column as stored. No truncation is done, since only a number is written.
    ''' </summary>
    Public Function UpdateOrderItemIntegrationStatus(OrderItem As GOrderItem, mdb As GMDB, GCommit As Boolean) As Boolean
        Dim Query As String
        Dim Result As Boolean = True
        If GCommit Then
            Result = mdb.BeginTransaction()
        End If
        If Result Then
            Query = "UPDATE OrderItem SET IntegrationStatus=" & OrderItem.IntegrationStatus
            Query = Query & " WHERE Order_InternalRef" & OrderItem.Order_InternalRef.VBtoSQLEgal
            Query = Query & " AND OrderItemID" & OrderItem.OrderItemID.VBtoSQLEgal
            Result = mdb.ExecuteQuery(Query)
        End If
        If GCommit Then
            mdb.EndTransaction(Result)
        End If
        UpdateOrderItemIntegrationStatus = Result
    End Function

    ''' <summary>
    ''' Inserts one OrderItem row from all fields of the object. Truncation and GCommit handling are
    ''' the same as in UpdateOrderItem.
    ''' </summary>
    Public Function AddNewOrderItem(OrderItem As GOrderItem, mdb As GMDB, GCommit As Boolean) As Boolean

        Dim Query As String
        Dim Result As Boolean = True

        TruncateFields(OrderItem)

        If GCommit Then
            Result = mdb.BeginTransaction()
        End If

        If Result Then
            ' Column names here and values below are paired by position, so any field change must
            ' edit both lists in the same place. OrderItemType comes before ErrorCode in both.
            Query = "INSERT INTO OrderItem (Order_InternalRef,OrderItemID,Contact_ContactID,Contact_Companycode,"
            Query = Query & "ProductID,ConsumerCategoryID,PriceCategoryID,MainOrderItemID,ValidityStartDate,"
            Query = Query & "TicketPrice,Quantity,CurrencyCode,IsDepotTicket,OrderType,OperationType,"
            Query = Query & "CanceledQuantity,OrderItemType,ErrorCode,ErrorMessage,IntegrationStatus,ReservationNumber)"
            Query = Query & "VALUES (" & OrderItem.Order_InternalRef.VBtoSQL()
            Query = Query & "," & OrderItem.OrderItemID.VBtoSQL()
            Query = Query & "," & OrderItem.Contact_ContactID.VBtoSQL()
            Query = Query & "," & OrderItem.Contact_CompanyCode.VBtoSQL()
            Query = Query & "," & OrderItem.ProductID.VBtoSQL()
            Query = Query & "," & OrderItem.ConsumerCategoryID.VBtoSQL()
            Query = Query & "," & OrderItem.PriceCategoryID.VBtoSQL()
            Query = Query & "," & OrderItem.MainOrderItemID.VBtoSQL()
            Query = Query & "," & OrderItem.ValidityStartDate.DateVBtoSQL(mdb.BaseType)
            Query = Query & "," & OrderItem.TicketPrice.VBtoSQL()
            Query = Query & "," & OrderItem.Quantity
            Query = Query & "," & OrderItem.CurrencyCode.VBtoSQL()
            Query = Query & "," & OrderItem.IsDepotTicket.VBtoSQL(mdb.BaseType)
            Query = Query & "," & OrderItem.OrderType
            Query = Query & "," & OrderItem.OperationType
            Query = Query & "," & OrderItem.CanceledQuantity
            Query = Query & "," & OrderItem.OrderItemType
            Query = Query & "," & OrderItem.ErrorCode
            Query = Query & "," & OrderItem.ErrorMessage.VBtoSQL()
            Query = Query & "," & OrderItem.IntegrationStatus
            Query = Query & "," & OrderItem.ReservationNumber.VBtoSQL()
            Query = Query & ")"
            Result = mdb.ExecuteQuery(Query)
        End If

        If GCommit Then
            mdb.EndTransaction(Result)
        End If

        AddNewOrderItem = Result

    End Function

    ''' <summary>
    ''' Every name read by InitOrderItemWithResult must appear here, and each query that uses this
    ''' list must alias OrderItem as OI. The order differs from the INSERT column list, which works
    ''' because rows are read by name.
    ''' </summary>
    Private Function GetOrderItemFieldList() As String
        Dim fieldList As String
        fieldList = "OI.Order_InternalRef,OI.OrderItemID,OI.Contact_ContactID,OI.Contact_Companycode,"
        fieldList = fieldList & "OI.ProductID,OI.ConsumerCategoryID,OI.PriceCategoryID,OI.MainOrderItemID,OI.ReservationNumber,"
        fieldList = fieldList & "OI.ValidityStartDate,OI.TicketPrice,OI.Quantity,OI.CurrencyCode,OI.IsDepotTicket,"
        fieldList = fieldList & "OI.OperationType,OI.CanceledQuantity,OI.OrderType,OI.IntegrationStatus,OI.OrderItemType,OI.ErrorCode,OI.ErrorMessage"
        GetOrderItemFieldList = fieldList
    End Function

    ''' <summary>
    ''' Fills the given item from the current row only and does not move the cursor; callers call
    ''' MoveNext themselves. Columns are found by unqualified name, so in a join where another table
    ''' has a column of the same name, the value read depends on which column the result set returns
    ''' for that name.
    ''' </summary>
    Private Sub InitOrderItemWithResult(result As GMDBResultSet, BaseType As GBasic.GDeclaration.EDBDriverType, ByRef OrderItem As GOrderItem)
        OrderItem.Order_InternalRef.SQLToVB(result.rdoColumns("Order_InternalRef").Value)
        OrderItem.OrderItemID.SQLToVB(result.rdoColumns("OrderItemID").Value)
        OrderItem.Contact_CompanyCode.SQLToVB(result.rdoColumns("Contact_Companycode").Value)
        OrderItem.Contact_ContactID.SQLToVB(result.rdoColumns("Contact_ContactID").Value)
        OrderItem.ProductID.SQLToVB(result.rdoColumns("ProductID").Value)
        OrderItem.ConsumerCategoryID.SQLToVB(result.rdoColumns("ConsumerCategoryID").Value)
        OrderItem.PriceCategoryID.SQLToVB(result.rdoColumns("PriceCategoryID").Value)
        OrderItem.MainOrderItemID.SQLToVB(result.rdoColumns("MainOrderItemID").Value)
        OrderItem.ValidityStartDate.SQLToVB(result.rdoColumns("ValidityStartDate").Value)
        OrderItem.TicketPrice.SQLToVB(result.rdoColumns("TicketPrice").Value)
        OrderItem.Quantity = result.rdoColumns("Quantity").Value
        OrderItem.CurrencyCode.SQLToVB(result.rdoColumns("CurrencyCode").Value)
        ' IsDepotTicket is the only field read with the driver type, matching the
        ' IsDepotTicket.VBtoSQL(mdb.BaseType) used on write.
        OrderItem.IsDepotTicket.SQLToVB(result.rdoColumns("IsDepotTicket").Value, BaseType)
        ' The enum columns are converted with CType from the number stored by the writers above.
        OrderItem.OrderType = CType(result.rdoColumns("OrderType").Value, GDeclaration.EOrderType)
        OrderItem.OperationType = CType(result.rdoColumns("OperationType").Value, GDeclaration.EOperationType)
        OrderItem.CanceledQuantity = result.rdoColumns("CanceledQuantity").Value
        OrderItem.OrderItemType = CType(result.rdoColumns("OrderItemType").Value, GOrderItem.OrderItemTypeEnum)
        OrderItem.ErrorCode = result.rdoColumns("ErrorCode").Value
        OrderItem.ErrorMessage.SQLToVB(result.rdoColumns("ErrorMessage").Value)
        OrderItem.IntegrationStatus = CType(result.rdoColumns("IntegrationStatus").Value, GDeclaration.EIntegrationStatus)
        OrderItem.ReservationNumber.SQLToVB(result.rdoColumns("ReservationNumber").Value)
    End Sub

    ''' <summary>
    ''' Deletes one ticket row keyed by order reference, order item id and ticket item id. Unlike
    ''' the other writers it takes no connection and always uses GGlobal.MDB for both the
    ''' transaction and the statement. A transaction a caller holds on another GMDB instance
    ''' therefore does not cover it.
    ''' </summary>
    Public Function DeleteTicketItem(TicketItem As GTicketItem, GCommit As Boolean) As Boolean

        Dim Result As Boolean
        Dim Query As String

        Result = True

        If GCommit Then
            Result = GGlobal.MDB.BeginTransaction()
        End If

        If Result Then

            Query = "DELETE FROM TicketItem"
            Query = Query & " WHERE Order_InternalRef" & TicketItem.Order_InternalRef.VBtoSQLEgal
            Query = Query & " AND OrderItemID" & TicketItem.OrderItemID.VBtoSQLEgal
            Query = Query & " AND TicketItemID" & TicketItem.TicketItemID.VBtoSQLEgal

            Result = GGlobal.MDB.ExecuteQuery(Query)

        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(Result)
        End If

        DeleteTicketItem = Result

    End Function

    ''' <summary>
    ''' Rewrites all data columns of one ticket keyed by its three ids, after TruncateFields applies
    ''' the ticket limits. The key columns are not changed.
    ''' </summary>
    Public Function UpdateTicketItem(TicketItem As GTicketItem, mdb As GMDB, GCommit As Boolean) As Boolean

        Dim Query As String
        Dim Result As Boolean = True

        TruncateFields(TicketItem)

        If GCommit Then
            Result = mdb.BeginTransaction()
        End If

        If Result Then
            With TicketItem
                Query = "UPDATE TicketItem SET Contact_ContactID=" & .Contact_ContactID.VBtoSQL
                Query = Query & ",Contact_CompanyCode=" & .Contact_CompanyCode.VBtoSQL
                Query = Query & ",IsCanceled=" & .IsCanceled.VBtoSQL(mdb.BaseType)
                ' TicketNumber, IdentificationType, IntegrationStatus and ErrorCode are appended
                ' as unquoted numbers.
                Query = Query & ",TicketNumber=" & .TicketNumber
                Query = Query & ",Identification=" & .Identification.VBtoSQL
                Query = Query & ",IdentificationType=" & .IdentificationType
                Query = Query & ",ReservationNumber=" & .ReservationNumber.VBtoSQL
                Query = Query & ",ACReservationNumber=" & .ACReservationNumber.VBtoSQL
                Query = Query & ",PermissionSerialNumber=" & .PermissionSerialNumber.VBtoSQL
                Query = Query & ",ACPermissionSerialNumber=" & .ACPermissionSerialNumber.VBtoSQL
                Query = Query & ",IntegrationStatus=" & .IntegrationStatus
                Query = Query & ",ErrorCode=" & .ErrorCode
                Query = Query & ",ErrorMessage=" & .ErrorMessage.VBtoSQL
                Query = Query & " WHERE Order_InternalRef" & .Order_InternalRef.VBtoSQLEgal
                Query = Query & " AND OrderItemID" & .OrderItemID.VBtoSQLEgal
                Query = Query & " AND TicketItemID" & .TicketItemID.VBtoSQLEgal
            End With
            Result = mdb.ExecuteQuery(Query)
        End If

        If GCommit Then
            mdb.EndTransaction(Result)
        End If

        UpdateTicketItem = Result

    End Function

    ''' <summary>
    ''' Inserts one ticket row. Names and values are paired by position, and PermissionSerialNumber
    ''' and ACPermissionSerialNumber come last in both lists.
    ''' </summary>
    Public Function AddNewTicketItem(TicketItem As GTicketItem, mdb As GMDB, GCommit As Boolean) As Boolean

        Dim Query As String
        Dim Result As Boolean = True

        TruncateFields(TicketItem)

        If GCommit Then
            Result = mdb.BeginTransaction()
        End If

        If Result Then
            With TicketItem
                Query = "INSERT INTO TicketItem (Order_InternalRef,OrderItemID,TicketItemID,Contact_ContactID,Contact_Companycode,"
                Query = Query & "IsCanceled,TicketNumber,Identification,IdentificationType,ReservationNumber,ACReservationNumber,"
                Query = Query & "IntegrationStatus,ErrorCode,ErrorMessage,PermissionSerialNumber,ACPermissionSerialNumber)"
                Query = Query & "VALUES (" & .Order_InternalRef.VBtoSQL()
                Query = Query & "," & .OrderItemID.VBtoSQL()
                Query = Query & "," & .TicketItemID.VBtoSQL()
                Query = Query & "," & .Contact_ContactID.VBtoSQL()
                Query = Query & "," & .Contact_CompanyCode.VBtoSQL()
                Query = Query & "," & .IsCanceled.VBtoSQL(mdb.BaseType)
                Query = Query & "," & .TicketNumber
                Query = Query & "," & .Identification.VBtoSQL()
                Query = Query & "," & .IdentificationType
                Query = Query & "," & .ReservationNumber.VBtoSQL()
                Query = Query & "," & .ACReservationNumber.VBtoSQL()
                Query = Query & "," & .IntegrationStatus
                Query = Query & "," & .ErrorCode
                Query = Query & "," & .ErrorMessage.VBtoSQL()
                Query = Query & "," & .PermissionSerialNumber.VBtoSQL()
                Query = Query & "," & .ACPermissionSerialNumber.VBtoSQL()
                Query = Query & ")"
            End With
            Result = mdb.ExecuteQuery(Query)
        End If

        If GCommit Then
            mdb.EndTransaction(Result)
        End If

        AddNewTicketItem = Result

    End Function

    ''' <summary>
    ''' Maps a permission serial number to the AC serial number stored on the same ticket row. Any
    ''' number of matching rows counts as found, and the value comes from the row the cursor starts
    ''' on. With no row the output is left unchanged and False is returned, without recording error
    ''' details.
    ''' </summary>
    Friend Function GetACPermissionSerialNumber(PermissionSerialNumber As GBString, mdb As GMDB, ByRef ACPermissionSerialNumber As String) As Boolean

        Dim Query As String
        Dim Result As Boolean
        Dim Rows As Integer
        Dim Results As GMDBResultSet

        Results = Nothing

        Query = "SELECT ACPermissionSerialNumber FROM TicketItem WHERE PermissionSerialNumber" & PermissionSerialNumber.VBtoSQLEgal

        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows)
        Result = Result And Rows > 0

        If Result Then
            ' The raw column value is turned into a string by the shared GBString.ConvertFromSQL.
            ACPermissionSerialNumber = GBString.ConvertFromSQL(Results.rdoColumns("ACPermissionSerialNumber").Value)
        End If
        If Not (Results Is Nothing) Then Results.Close()

        GetACPermissionSerialNumber = Result

    End Function

    ''' <summary>
    ''' Reverse of GetACPermissionSerialNumber: it looks up by ACPermissionSerialNumber and returns
    ''' PermissionSerialNumber from the first row. The found and not-found rules are the same.
    ''' </summary>
    Friend Function GetPermissionSerialNumber(ACPermissionSerialNumber As GBString, mdb As GMDB, ByRef PermissionSerialNumber As String) As Boolean

        Dim Query As String
        Dim Result As Boolean
        Dim Rows As Integer
        Dim Results As GMDBResultSet

        Results = Nothing

        Query = "SELECT PermissionSerialNumber FROM TicketItem WHERE ACPermissionSerialNumber" & ACPermissionSerialNumber.VBtoSQLEgal

        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows)
        Result = Result And Rows > 0

        If Result Then
            PermissionSerialNumber = GBString.ConvertFromSQL(Results.rdoColumns("PermissionSerialNumber").Value)
        End If
        If Not (Results Is Nothing) Then Results.Close()

        GetPermissionSerialNumber = Result

    End Function

    ''' <summary>
    ''' Counterpart of InitOrderItemWithResult for tickets. It fills an existing GTicketItem from
    ''' the current row by unqualified column name and leaves the cursor in place. IsCanceled is the
    ''' only field converted with BaseType, matching how it is written.
    ''' </summary>
    Private Sub InitTicketItemWithResult(result As GMDBResultSet, BaseType As GBasic.GDeclaration.EDBDriverType, ByRef TicketItem As GTicketItem)
        With TicketItem
            .Order_InternalRef.SQLToVB(result.rdoColumns("Order_InternalRef").Value)
            .OrderItemID.SQLToVB(result.rdoColumns("OrderItemID").Value)
            .TicketItemID.SQLToVB(result.rdoColumns("TicketItemID").Value)
            .Contact_CompanyCode.SQLToVB(result.rdoColumns("Contact_Companycode").Value)
            .Contact_ContactID.SQLToVB(result.rdoColumns("Contact_ContactID").Value)
            .IsCanceled.SQLToVB(result.rdoColumns("IsCanceled").Value, BaseType)
            .TicketNumber = result.rdoColumns("TicketNumber").Value
            .Identification.SQLToVB(result.rdoColumns("Identification").Value)
            .IdentificationType = DirectCast(result.rdoColumns("IdentificationType").Value, GDeclaration.EIdentificationType)
            .ReservationNumber.SQLToVB(result.rdoColumns("ReservationNumber").Value)
            .ACReservationNumber.SQLToVB(result.rdoColumns("ACReservationNumber").Value)
            .IntegrationStatus = result.rdoColumns("IntegrationStatus").Value
            .ErrorCode = result.rdoColumns("ErrorCode").Value
            .ErrorMessage.SQLToVB(result.rdoColumns("ErrorMessage").Value)
            .PermissionSerialNumber.SQLToVB(result.rdoColumns("PermissionSerialNumber").Value)
            .ACPermissionSerialNumber.SQLToVB(result.rdoColumns("ACPermissionSerialNumber").Value)
        End With
    End Sub

    ''' <summary>
    ''' Must list every column that InitTicketItemWithResult reads; queries using it alias
    ''' TicketItem as TI.
    ''' </summary>
    Private Function GetTicketItemFieldList() As String
        Dim fieldList As String
        fieldList = "TI.Order_InternalRef,TI.OrderItemID,TI.TicketItemID,TI.Contact_ContactID,TI.Contact_Companycode,"
        fieldList = fieldList & "TI.IsCanceled,TI.TicketNumber,TI.Identification,TI.IdentificationType,TI.ReservationNumber,"
        fieldList = fieldList & "TI.ACReservationNumber,TI.IntegrationStatus,TI.ErrorCode,TI.ErrorMessage,TI.PermissionSerialNumber,TI.ACPermissionSerialNumber"
        GetTicketItemFieldList = fieldList
    End Function

    ''' <summary>
    ''' Appends all tickets of one order item to the caller's existing collection, which is neither
    ''' created nor cleared here. Zero rows are treated like a failed query: False is returned and
    ''' the order reference is recorded in GGlobal.Error.
    ''' </summary>
    Public Function GetTicketItemsFromOrderItem(Order_InternalRef As GBString, OrderItemID As GBString, mdb As GMDB, ByRef TicketItems As GGenericCollection(Of GTicketItem)) As Boolean

        Dim result As Boolean
        Dim Query As String
        Dim Results As GMDBResultSet
        Dim objTicketItem As GTicketItem
        Dim rows As Integer

        Results = Nothing

        'Busca os bilhetes
        Query = "SELECT " & GetTicketItemFieldList()
        Query = Query & " FROM TicketItem as TI"
        ' The unqualified column names are unambiguous here, because only TicketItem is in the
        ' FROM clause.
        Query = Query & " WHERE Order_InternalRef" & Order_InternalRef.VBtoSQLEgal
        Query = Query & " AND OrderItemID" & OrderItemID.VBtoSQLEgal

        result = mdb.ExecuteQueryWithResult(Query, Results, rows)
        result = result And rows > 0

        If result Then

            While Not Results.EOF

                objTicketItem = New GTicketItem
                InitTicketItemWithResult(Results, mdb.BaseType, objTicketItem)
                ' Tickets are added without a key argument, unlike order items in
                ' GetAllOrderItemsFromOrder.
                TicketItems.Add(objTicketItem, Nothing, Nothing, Nothing)

                Results.MoveNext()

            End While

        Else

            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = Order_InternalRef.Value

        End If

        If Not (Results Is Nothing) Then
            Results.Close()
        End If

        GetTicketItemsFromOrderItem = result

    End Function

    ''' <summary>
    ''' List-based variant that takes plain strings. ticketItems is Nothing after a failed query and
    ''' also when no ticket exists. Only a failed query returns False and records error details.
    ''' </summary>
    Public Function FindTicketItemsOfOrderItem(order_InternalRef As String, orderItemID As String, mdb As GMDB, ByRef ticketItems As List(Of GTicketItem)) As Boolean
        Dim rows As Integer
        Dim query As String
        Dim results As GMDBResultSet = Nothing

        query = "SELECT " & GetTicketItemFieldList()
        query = query & " FROM TicketItem as TI"
        ' The shared GBString.VBtoSQLEgal builds the same comparison from a plain string that the
        ' instance form builds elsewhere.
        query = query & " WHERE Order_InternalRef" & GBString.VBtoSQLEgal(order_InternalRef)
        query = query & " AND OrderItemID" & GBString.VBtoSQLEgal(orderItemID)
        Try
            ticketItems = Nothing
            If Not mdb.ExecuteQueryWithResult(query, results, rows) Then
                GGlobal.Error.Class = Me.GetType.Name
                GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
                GGlobal.Error.Info = order_InternalRef
                Return False
            End If
            If rows > 0 Then
                ticketItems = New List(Of GTicketItem)
                While Not results.EOF
                    Dim ticketItem As New GTicketItem
                    InitTicketItemWithResult(results, mdb.BaseType, ticketItem)
                    ticketItems.Add(ticketItem)
                    results.MoveNext()
                End While
            End If
            Return True
        Finally
            results?.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds a ticket by id, accepting it only when exactly one row matches and its order item
    ''' belongs to one of the partner's orders. Both outputs must be existing instances. When that
    ''' first query fails or returns a count other than one, nothing is filled and the ticket id
    ''' goes to GGlobal.Error.Info.
    ''' </summary>
    Public Function GetTicketItemData(partner As GPartner, TicketItemId As GBasic.GBString, mdb As GMDB, ByRef orderItem As GOrderItem, ByRef ticketItem As GTicketItem) As Boolean

        Dim Query As String
        Dim Rows As Integer
        Dim Result As Boolean
        Dim Results As GMDBResultSet

        Results = Nothing

        ' Both field lists are selected so that the ticket is matched with its order item and order.
        Query = "SELECT " & GetTicketItemFieldList() & "," & GetOrderItemFieldList()
        Query = Query & " FROM TicketItem as TI, [Order] as O, OrderItem as OI"
        Query = Query & " WHERE TI.TicketItemId" & TicketItemId.VBtoSQLEgal
        Query = Query & " AND TI.Order_InternalRef=OI.Order_InternalRef"
        Query = Query & " AND TI.OrderItemId=OI.OrderItemId"
        Query = Query & " AND O.InternalRef=OI.Order_InternalRef"
        Query = Query & " AND O.Partner_CompanyCode" & partner.CompanyCode.VBtoSQLEgal
        Query = Query & " AND O.Partner_Code" & partner.Code.VBtoSQLEgal

        Result = mdb.ExecuteQueryWithResult(Query, Results, Rows) And Rows = 1

        If Result Then
            ' The ticket is filled from this row, where the column names that both tables share
            ' read the ticket's columns; the order item is then read by its key from its own
            ' columns alone. The caller must pass existing instances.
            InitTicketItemWithResult(Results, mdb.BaseType, ticketItem)
            ' Closed before the variable is reused for the second query; the final Close below
            ' then releases the second result set.
            Results.Close()
            Query = "SELECT " & GetOrderItemFieldList() & " FROM OrderItem as OI"
            Query = Query & " WHERE OI.Order_InternalRef" & ticketItem.Order_InternalRef.VBtoSQLEgal
            Query = Query & " AND OI.OrderItemID" & ticketItem.OrderItemID.VBtoSQLEgal
            ' This variant returns no row count, so Result reflects only whether the query ran.
            Result = mdb.ExecuteQueryWithResultNoNbr(Query, Results)
            If Result Then InitOrderItemWithResult(Results, mdb.BaseType, orderItem)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = TicketItemId.Value
        End If

        If Not (Results Is Nothing) Then
            Results.Close()
        End If

        GetTicketItemData = Result

    End Function

    ''' <summary>
    ''' Passes each length-limited ticket text field to GGlobal.TruncateString with its maximum:
    ''' ErrorMessage and ACReservationNumber 64, Identification 50, ReservationNumber 20, and both
    ''' permission serial numbers 32. Numeric and boolean fields get no limit.
    ''' </summary>
    Private Sub TruncateFields(obj As GTicketItem)
        With obj
            GGlobal.TruncateString(.ErrorMessage.Value, 64)
            GGlobal.TruncateString(.Identification.Value, 50)
            GGlobal.TruncateString(.ReservationNumber.Value, 20)
            GGlobal.TruncateString(.ACReservationNumber.Value, 64)
            GGlobal.TruncateString(.PermissionSerialNumber.Value, 32)
            GGlobal.TruncateString(.ACPermissionSerialNumber.Value, 32)
        End With
    End Sub

    ''' <summary>
    ''' ErrorMessage (64), ReservationNumber (20) and CurrencyCode (5) go through
    ''' GGlobal.TruncateString. ValidityStartDate goes through GGlobal.TruncateDate before the
    ''' writers format it for SQL. ErrorMessage and ReservationNumber have the same limits as in the
    ''' ticket version.
    ''' </summary>
    Private Sub TruncateFields(obj As GOrderItem)
        With obj
            GGlobal.TruncateString(.ErrorMessage.Value, 64)
            GGlobal.TruncateString(.ReservationNumber.Value, 20)
            GGlobal.TruncateString(.CurrencyCode.Value, 5)
            GGlobal.TruncateDate(.ValidityStartDate.Value)
        End With
    End Sub

End Class
