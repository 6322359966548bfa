''' <summary>
''' Reads and writes key/value attributes attached to contacts, orders, order items and ticket
''' items, each kept in its own table and keyed by the parent's identifiers plus AKey. Lookups and
''' list reads build SELECT text, run it through the GMDB passed in, copy each row into an object
''' with a private Init...WithResult routine, and close the result set before returning. On failure
''' they write the class, the method and the key values into the shared GGlobal.Error. Inserts run
''' TruncateFields first and open their own transaction only when GCommit is True. Image bytes are
''' written in a second UpdateBlob step, and any failed insert falls back to a lookup of the same
''' key.
''' </summary>
Friend Class GMAttribute

   Public Function FindContactAttribute(ByVal Contact_CompanyCode As GBasic.GBString, _
                                 ByVal Contact_ContactID As GBasic.GBString, _
                                 ByVal AKey As GBasic.GBString, _
                                 ByVal mdb As GBasic.GMDB, _
                                 ByRef ContactAttribute As GContactAttribute) _
                                 As Boolean
      Dim SQLString As String
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim ResultSize As Integer
      
      SQLString = "SELECT Contact_CompanyCode,Contact_ContactID,AKey,StringValue"
      SQLString = SQLString & " FROM ContactAttribute"
      ' The text from VBtoSQLEgal is appended straight after each column name with no operator in
      ' between, so it supplies the comparison along with the value. The three conditions together
      ' select one attribute of one contact.
      SQLString = SQLString & " WHERE Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal
      SQLString = SQLString & " AND Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
      SQLString = SQLString & " AND AKey" & AKey.VBtoSQLEgal
      ' VB's And evaluates both sides, left first, so ResultSize is read after the query has
      ' filled it. Success needs exactly one row, so zero rows or two rows for the same key both
      ' return False and skip the copy into ContactAttribute.
      FindContactAttribute = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize) And ResultSize = 1
      If FindContactAttribute Then
         InitContactAttributeWithResult(result, mdb.BaseType, ContactAttribute)
      Else
         ' On failure the shared GGlobal.Error is overwritten with this class name, this method
         ' name and the contact key values.
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
      End If

      ' result starts as Nothing and may stay so if the query opened no set, hence the check. The
      ' set is closed on both the found and the not-found paths.
      If Not result Is Nothing Then result.Close()

   End Function
   
   Public Function FindOrderAttribute(ByVal Order_InternalRef As GBasic.GBString, _
                                 ByVal AKey As GBasic.GBString, _
                                 ByVal mdb As GBasic.GMDB, _
                                 ByRef OrderAttribute As GOrderAttribute) _
                                 As Boolean
      Dim SQLString As String
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim ResultSize As Integer
      
      ' ImageValue is selected as well as StringValue because InitOrderAttributeWithResult picks
      ' between them according to Type.
      SQLString = "SELECT Order_InternalRef,AKey,Type,StringValue,ImageValue"
      SQLString = SQLString & " FROM OrderAttribute"
      SQLString = SQLString & " WHERE Order_InternalRef" & Order_InternalRef.VBtoSQLEgal
      SQLString = SQLString & " AND AKey" & AKey.VBtoSQLEgal
      ' Same single-row rule as the contact lookup: the query must succeed and return exactly one
      ' row for this order and key.
      FindOrderAttribute = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize) And ResultSize = 1
      If FindOrderAttribute Then
         InitOrderAttributeWithResult(result, mdb.BaseType, OrderAttribute)
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Order_InternalRef.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function

   Public Function FindOrderItemAttribute(ByVal Order_InternalRef As GBasic.GBString, _
                                 ByVal OrderItemID As GBasic.GBString, _
                                 ByVal AKey As GBasic.GBString, _
                                 ByVal mdb As GBasic.GMDB, _
                                 ByRef OrderItemAttribute As GOrderItemAttribute) _
                                 As Boolean
      Dim SQLString As String
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim ResultSize As Integer
      
      SQLString = "SELECT Order_InternalRef,OrderItemID,AKey,Type,StringValue,ImageValue"
      SQLString = SQLString & " FROM OrderItemAttribute"
      SQLString = SQLString & " WHERE Order_InternalRef" & Order_InternalRef.VBtoSQLEgal
      SQLString = SQLString & " AND OrderItemID" & OrderItemID.VBtoSQLEgal
      SQLString = SQLString & " AND AKey" & AKey.VBtoSQLEgal
      ' The match now needs three key parts, so two items of one order can each carry the same
      ' AKey.
      FindOrderItemAttribute = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize) And ResultSize = 1
      If FindOrderItemAttribute Then
         InitOrderItemAttributeWithResult(result, mdb.BaseType, OrderItemAttribute)
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Order_InternalRef.Value & " " & OrderItemID.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function
   
   Public Function FindTicketItemAttribute(ByVal Order_InternalRef As GBasic.GBString, _
                                 ByVal OrderItemID As GBasic.GBString, _
                                 ByVal TicketItemID As GBasic.GBString, _
                                 ByVal AKey As GBasic.GBString, _
                                 ByVal mdb As GBasic.GMDB, _
                                 ByRef TicketItemAttribute As GTicketItemAttribute) _
                                 As Boolean
      Dim SQLString As String
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim ResultSize As Integer
      
      SQLString = "SELECT Order_InternalRef,OrderItemID,TicketItemID,AKey,Type, StringValue,ImageValue"
      SQLString = SQLString & " FROM TicketItemAttribute"
      SQLString = SQLString & " WHERE Order_InternalRef" & Order_InternalRef.VBtoSQLEgal
      SQLString = SQLString & " AND OrderItemID" & OrderItemID.VBtoSQLEgal
      SQLString = SQLString & " AND TicketItemID" & TicketItemID.VBtoSQLEgal
      SQLString = SQLString & " AND AKey" & AKey.VBtoSQLEgal
      ' Four key parts must match, and again exactly one row counts as found.
      FindTicketItemAttribute = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize) And ResultSize = 1
      If FindTicketItemAttribute Then
         InitTicketItemAttributeWithResult(result, mdb.BaseType, TicketItemAttribute)
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Order_InternalRef.Value & " " & OrderItemID.Value & " " & _
                              TicketItemID.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function
   Public Function GetAllOrderAttributes(ByVal Order As GOrder, _
                                   ByVal mdb As GBasic.GMDB, _
                                   ByRef OAttributes As GBasic.GGenericCollection(Of GOrderAttribute) _
                                   ) As Boolean
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim attribute As GOrderAttribute
      Dim ResultSize As Integer
      Dim SQLString As String
      
      'Table - OrderAttribute ---------------------------------------------
      SQLString = "SELECT Order_InternalRef,AKey,Type,StringValue,ImageValue"
      SQLString = SQLString & " FROM OrderAttribute"
      SQLString = SQLString & " WHERE Order_InternalRef" & Order.InternalRef.VBtoSQLEgal
      ' Unlike the Find functions, success depends only on the query running and not on the row
      ' count.
      GetAllOrderAttributes = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize)
      If GetAllOrderAttributes Then
         ' The collection is created only on success, so on failure OAttributes keeps whatever the
         ' caller passed in. A successful query with no rows yields an empty collection.
         OAttributes = New GBasic.GGenericCollection(Of GOrderAttribute)
         While Not result.EOF
            ' A fresh object is built on each pass, so every collection entry is a separate
            ' instance. MoveNext then advances toward EOF, and the loop ends there.
            attribute = New GOrderAttribute
            InitOrderAttributeWithResult(result, mdb.BaseType, attribute)
            OAttributes.Add(attribute)
            result.MoveNext()
         End While
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Order.InternalRef.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function
   
   Public Function GetAllOrderItemAttributes(ByVal OrderItem As GOrderItem, _
                                   ByVal mdb As GBasic.GMDB, _
                                   ByRef OIAttributes As GBasic.GGenericCollection(Of GOrderItemAttribute) _
                                   ) As Boolean
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim attribute As GOrderItemAttribute
      Dim ResultSize As Integer
      Dim SQLString As String
      
      'Table - OrderItemAttribute ---------------------------------------------
      SQLString = "SELECT Order_InternalRef,OrderItemID,AKey,Type,StringValue,ImageValue"
      SQLString = SQLString & " FROM OrderItemAttribute"
      ' The key comes from the GOrderItem itself, so every attribute of that one item is returned,
      ' whatever its AKey.
      SQLString = SQLString & " WHERE Order_InternalRef" & OrderItem.Order_InternalRef.VBtoSQLEgal
      SQLString = SQLString & " AND OrderItemID" & OrderItem.OrderItemID.VBtoSQLEgal
      GetAllOrderItemAttributes = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize)
      If GetAllOrderItemAttributes Then
         ' As with orders, the collection is only replaced when the query succeeds.
         OIAttributes = New GBasic.GGenericCollection(Of GOrderItemAttribute)
         While Not result.EOF
            attribute = New GOrderItemAttribute
            InitOrderItemAttributeWithResult(result, mdb.BaseType, attribute)
            OIAttributes.Add(attribute)
            result.MoveNext()
         End While
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = OrderItem.Order_InternalRef.Value & " " & OrderItem.OrderItemID.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function
   
   Public Function GetAllTicketItemAttributes(ByVal TicketItem As GTicketItem, _
                                   ByVal mdb As GBasic.GMDB, _
                                   ByRef attributes As GBasic.GGenericCollection(Of GTicketItemAttribute) _
                                   ) As Boolean
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim attribute As GTicketItemAttribute
      Dim ResultSize As Integer
      Dim SQLString As String
      
      'Table - TicketItemAttribute ---------------------------------------------
      SQLString = "SELECT Order_InternalRef,OrderItemID,TicketItemID,AKey,Type,StringValue,ImageValue"
      SQLString = SQLString & " FROM TicketItemAttribute"
      ' All three parts of the ticket item's key narrow the rows, and AKey is left open so every
      ' attribute comes back.
      SQLString = SQLString & " WHERE Order_InternalRef" & TicketItem.Order_InternalRef.VBtoSQLEgal
      SQLString = SQLString & " AND OrderItemID" & TicketItem.OrderItemID.VBtoSQLEgal
      SQLString = SQLString & " AND TicketItemID" & TicketItem.TicketItemID.VBtoSQLEgal
      GetAllTicketItemAttributes = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize)
      If GetAllTicketItemAttributes Then
         attributes = New GBasic.GGenericCollection(Of GTicketItemAttribute)
         While Not result.EOF
            attribute = New GTicketItemAttribute
            InitTicketItemAttributeWithResult(result, mdb.BaseType, attribute)
            attributes.Add(attribute)
            result.MoveNext()
         End While
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = TicketItem.Order_InternalRef.Value & " " & TicketItem.OrderItemID.Value & _
                              " " & TicketItem.TicketItemID.Value
      End If

      If Not result Is Nothing Then result.Close()
      
   End Function
   Public Function GetAllContactAttributes(ByVal Contact_CompanyCode As GBasic.GBString, _
                                 ByVal Contact_ContactID As GBasic.GBString, _
                                 ByVal mdb As GBasic.GMDB, _
                                 ByRef attributes As List(Of GContactAttribute) _
                                 ) As Boolean
      Dim result As GBasic.GMDBResultSet = Nothing
      Dim ResultSize As Integer
      Dim SQLString As String
      
      'Table - ContactAttribute ---------------------------------------------
      SQLString = "SELECT Contact_CompanyCode,Contact_ContactID"
      SQLString = SQLString & ", AKey, StringValue"
      SQLString = SQLString & " FROM ContactAttribute"
      SQLString = SQLString & " WHERE Contact_CompanyCode" & Contact_CompanyCode.VBtoSQLEgal
      SQLString = SQLString & " AND Contact_ContactID" & Contact_ContactID.VBtoSQLEgal
      GetAllContactAttributes = mdb.ExecuteQueryWithResult(SQLString, result, ResultSize)
      If GetAllContactAttributes Then
         ' Same pattern as the other list reads, but it fills a List rather than a
         ' GGenericCollection. A new List replaces the caller's only on success.
         attributes = New List(Of GContactAttribute)
         While Not result.EOF
            Dim attribute As GContactAttribute = New GContactAttribute
            InitContactAttributeWithResult(result, mdb.BaseType, attribute)
            attributes.Add(attribute)
            result.MoveNext()
         End While
      Else
         GGlobal.Error.Class = Me.GetType().Name
         GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
         GGlobal.Error.Info = Contact_CompanyCode.Value & " " & Contact_ContactID.Value
      End If

      If Not result Is Nothing Then result.Close()

   End Function
   Public Function AddNewOrderAttribute(ByVal OrderAttribute As GOrderAttribute, _
                                     ByVal mdb As GBasic.GMDB, _
                                     ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      ' Starts True so that, when GCommit is False and no transaction is opened here, the insert
      ' still runs.
      AddNewOrderAttribute = True

      ' With GCommit True, a failed BeginTransaction skips the insert but still reaches the lookup
      ' fallback and EndTransaction below.
      If GCommit Then AddNewOrderAttribute = mdb.BeginTransaction
      If AddNewOrderAttribute Then
         ' Key and value lengths are limited before the INSERT text is built, so the truncated
         ' values are the ones stored and later used in the blob WHERE clause.
         TruncateFields(OrderAttribute)
         
         'Table - OrderAttribute --------------------------
         With OrderAttribute
            ' ImageValue is left out of the INSERT, so image bytes reach the row only through
            ' UpdateBlob afterwards.
            SQLString = "INSERT INTO OrderAttribute "
            SQLString = SQLString & "(Order_InternalRef,AKey,Type"
            SQLString = SQLString & ",StringValue)"
            SQLString = SQLString & "VALUES (" & .Order_InternalRef.VBtoSQL
            SQLString = SQLString & "," & .AKey.VBtoSQL
            ' Type is concatenated unquoted, unlike the string fields that go through VBtoSQL.
            SQLString = SQLString & "," & .Type
            SQLString = SQLString & "," & .StringValue.VBtoSQL
            SQLString = SQLString & ")"
            AddNewOrderAttribute = mdb.ExecuteQuery(SQLString)
            ' The blob step runs only for image-type attributes with a non-empty byte array. For
            ' example, Type EImage with ImageValue of length 0 is inserted with key, type and
            ' StringValue only, and the result stays True.
            If AddNewOrderAttribute And .Type = GDeclaration.EAttributeType.EImage Then
               If Not .ImageValue Is Nothing AndAlso .ImageValue.Length > 0 Then
                  ' This WHERE text targets the row just inserted by Order_InternalRef and AKey,
                  ' the same pair FindOrderAttribute looks up.
                  SQLString = " WHERE Order_InternalRef" & .Order_InternalRef.VBtoSQLEgal
                  SQLString = SQLString & " AND AKey" & .AKey.VBtoSQLEgal
                  
                  AddNewOrderAttribute = mdb.UpdateBlob("OrderAttribute", "ImageValue", SQLString, .ImageValue)
               End If
            End If
         End With
      End If

      ' Any failure, whether of the transaction start, the insert or the blob write, is followed
      ' by a lookup. If a row with this Order_InternalRef and AKey exists, the function reports
      ' True, so an attribute that is already present counts as added. The dummy receives the
      ' found row and is then dropped.
      If Not AddNewOrderAttribute Then
         Dim dummy As New GOrderAttribute
         AddNewOrderAttribute = FindOrderAttribute(OrderAttribute.Order_InternalRef, OrderAttribute.AKey, mdb, dummy)
      End If
      
      ' EndTransaction receives the final result, including the outcome of the fallback lookup.
      If GCommit Then mdb.EndTransaction(AddNewOrderAttribute)
      
   End Function
   
   Public Function AddNewOrderItemAttribute(ByVal OrderItemAttribute As GOrderItemAttribute, _
                                     ByVal mdb As GBasic.GMDB, _
                                     ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      AddNewOrderItemAttribute = True

      ' Same transaction rule as AddNewOrderAttribute: a transaction is opened only when GCommit
      ' is True.
      If GCommit Then AddNewOrderItemAttribute = mdb.BeginTransaction
      If AddNewOrderItemAttribute Then
         TruncateFields(OrderItemAttribute)
         
         'Table - OrderItemAttribute ----------------------
         With OrderItemAttribute
            SQLString = "INSERT INTO OrderItemAttribute "
            SQLString = SQLString & "(Order_InternalRef,OrderItemID,AKey,Type"
            SQLString = SQLString & ",StringValue)"
            SQLString = SQLString & "VALUES (" & .Order_InternalRef.VBtoSQL
            SQLString = SQLString & "," & .OrderItemID.VBtoSQL
            SQLString = SQLString & "," & .AKey.VBtoSQL
            SQLString = SQLString & "," & .Type
            SQLString = SQLString & "," & .StringValue.VBtoSQL
            SQLString = SQLString & ")"
            AddNewOrderItemAttribute = mdb.ExecuteQuery(SQLString)
            ' The blob is written only for non-empty image data. Its WHERE clause adds
            ' OrderItemID, so only this item's row with this AKey is updated.
            If AddNewOrderItemAttribute And .Type = GDeclaration.EAttributeType.EImage Then
               If Not .ImageValue Is Nothing AndAlso .ImageValue.Length > 0 Then
                  SQLString = " WHERE Order_InternalRef" & .Order_InternalRef.VBtoSQLEgal
                  SQLString = SQLString & " AND OrderItemID" & .OrderItemID.VBtoSQLEgal
                  SQLString = SQLString & " AND AKey" & .AKey.VBtoSQLEgal
                  
                  AddNewOrderItemAttribute = mdb.UpdateBlob("OrderItemAttribute", "ImageValue", SQLString, .ImageValue)
               End If
            End If
         End With
      End If

      ' The fallback lookup uses the full three-part key, and an existing row turns a failed
      ' insert into True.
      If Not AddNewOrderItemAttribute Then
         Dim dummy As New GOrderItemAttribute
         AddNewOrderItemAttribute = FindOrderItemAttribute(OrderItemAttribute.Order_InternalRef, OrderItemAttribute.OrderItemID, OrderItemAttribute.AKey, mdb, dummy)
      End If
      
      If GCommit Then mdb.EndTransaction(AddNewOrderItemAttribute)
      
   End Function
   
   Public Function AddNewTicketItemAttribute(ByVal TicketItemAttribute As GTicketItemAttribute, _
                                     ByVal mdb As GBasic.GMDB, _
                                     ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      AddNewTicketItemAttribute = True

      ' A transaction is opened only when GCommit is True. Otherwise the insert and blob write run
      ' without one here.
      If GCommit Then AddNewTicketItemAttribute = mdb.BeginTransaction
      If AddNewTicketItemAttribute Then
         TruncateFields(TicketItemAttribute)
         
         'Table - TicketItemAttribute --------------------
         With TicketItemAttribute
            SQLString = "INSERT INTO TicketItemAttribute "
            SQLString = SQLString & "(Order_InternalRef,OrderItemID,TicketItemID,AKey,Type"
            SQLString = SQLString & ",StringValue)"
            SQLString = SQLString & "VALUES (" & .Order_InternalRef.VBtoSQL
            SQLString = SQLString & "," & .OrderItemID.VBtoSQL
            SQLString = SQLString & "," & .TicketItemID.VBtoSQL
            SQLString = SQLString & "," & .AKey.VBtoSQL
            SQLString = SQLString & "," & .Type
            SQLString = SQLString & "," & .StringValue.VBtoSQL
            SQLString = SQLString & ")"
            AddNewTicketItemAttribute = mdb.ExecuteQuery(SQLString)
            ' The blob step needs all four key parts in its WHERE clause to reach the row inserted
            ' just above.
            If AddNewTicketItemAttribute And .Type = GDeclaration.EAttributeType.EImage Then
               If Not .ImageValue Is Nothing AndAlso .ImageValue.Length > 0 Then
                  SQLString = " WHERE Order_InternalRef" & .Order_InternalRef.VBtoSQLEgal
                  SQLString = SQLString & " AND OrderItemID" & .OrderItemID.VBtoSQLEgal
                  SQLString = SQLString & " AND TicketItemID" & .TicketItemID.VBtoSQLEgal
                  SQLString = SQLString & " AND AKey" & .AKey.VBtoSQLEgal
                  
                  AddNewTicketItemAttribute = mdb.UpdateBlob("TicketItemAttribute", "ImageValue", SQLString, .ImageValue)
               End If
            End If
         End With
      End If

      ' As with the other inserts, a failure becomes True when a row with the same four-part key
      ' is found.
      If Not AddNewTicketItemAttribute Then
         Dim dummy As New GTicketItemAttribute
         AddNewTicketItemAttribute = FindTicketItemAttribute(TicketItemAttribute.Order_InternalRef, _
                                                   TicketItemAttribute.OrderItemID, _
                                                   TicketItemAttribute.TicketItemID, _
                                                   TicketItemAttribute.AKey, mdb, dummy)
      End If
      
      If GCommit Then mdb.EndTransaction(AddNewTicketItemAttribute)
      
   End Function
   
   Public Function AddNewContactAttribute(ByVal ContactAttribute As GContactAttribute, _
                                  ByVal mdb As GBasic.GMDB, _
                                  ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      AddNewContactAttribute = True

      If GCommit Then AddNewContactAttribute = mdb.BeginTransaction
      If AddNewContactAttribute Then

         ' Contact attributes get tighter limits than the order-side ones: 32 for AKey and 128 for
         ' StringValue.
         TruncateFields(ContactAttribute)
         
         ' Contact attributes have no Type or image column, so a single INSERT writes the whole
         ' attribute.
         With ContactAttribute
            SQLString = "INSERT INTO ContactAttribute "
            SQLString = SQLString & "(Contact_CompanyCode,Contact_ContactID,AKey,StringValue)"
            SQLString = SQLString & "VALUES (" & .Contact_CompanyCode.VBtoSQL
            SQLString = SQLString & "," & .Contact_ContactID.VBtoSQL
            SQLString = SQLString & "," & .AKey.VBtoSQL
            SQLString = SQLString & "," & .StringValue.VBtoSQL
            SQLString = SQLString & ")"
         End With

         'if for any reason the ContactAttribute is already present
         AddNewContactAttribute = mdb.ExecuteQuery(SQLString)
      End If
      
      ' The lookup fallback matches on company code, contact ID and AKey, the same three values
      ' FindContactAttribute needs for its single-row match.
      If Not AddNewContactAttribute Then
         Dim dummy As New GContactAttribute
         AddNewContactAttribute = FindContactAttribute(ContactAttribute.Contact_CompanyCode, _
                                                   ContactAttribute.Contact_ContactID, _
                                                   ContactAttribute.AKey, mdb, dummy)
      End If
      
      If GCommit Then mdb.EndTransaction(AddNewContactAttribute)

   End Function
   
   Public Function DeleteAllContactAttributes(ByVal Contact As GContact, _
                                     ByVal mdb As GBasic.GMDB, _
                                     ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      DeleteAllContactAttributes = True
      
      If GCommit Then DeleteAllContactAttributes = mdb.BeginTransaction
      If DeleteAllContactAttributes Then
         ' One statement removes every attribute row of the contact, whatever its AKey. The key
         ' comes from the GContact's CompanyCode and ContactID rather than from separate strings.
         SQLString = "DELETE FROM ContactAttribute"
         SQLString = SQLString & " WHERE Contact_CompanyCode" & Contact.CompanyCode.VBtoSQLEgal
         SQLString = SQLString & " AND Contact_ContactID" & Contact.ContactID.VBtoSQLEgal
         DeleteAllContactAttributes = mdb.ExecuteQuery(SQLString)
      End If
      
      ' Without GCommit the delete runs without a transaction of its own.
      If GCommit Then mdb.EndTransaction(DeleteAllContactAttributes)
      
   End Function
   
   
   
   Private Sub InitOrderItemAttributeWithResult(ByVal result As GBasic.GMDBResultSet, _
                                        ByVal BaseType As GBasic.GDeclaration.EDBDriverType, _
                                          ByRef OrderItemAttribute As GOrderItemAttribute)

      With OrderItemAttribute
         .Order_InternalRef.SQLToVB(result.rdoColumns("Order_InternalRef").Value)
         .OrderItemID.SQLToVB(result.rdoColumns("OrderItemID").Value)
         .AKey.SQLToVB(result.rdoColumns("AKey").Value)
         ' Type is read first because it decides which value column is copied.
         .Type = result.rdoColumns("Type").Value
         ' For image rows only ImageValue is read, and only when it is not DBNull, so a NULL blob
         ' leaves the object's ImageValue unchanged. StringValue is read only for the other types.
         If .Type = GDeclaration.EAttributeType.EImage Then
            If Not IsDBNull(result.rdoColumns("ImageValue").Value) Then .ImageValue = result.rdoColumns("ImageValue").Value
         Else
            .StringValue.SQLToVB(result.rdoColumns("StringValue").Value)
         End If
      End With

   End Sub
   
   Private Sub InitOrderAttributeWithResult(ByVal result As GBasic.GMDBResultSet, _
                                        ByVal BaseType As GBasic.GDeclaration.EDBDriverType, _
                                          ByRef OrderAttribute As GOrderAttribute)

      With OrderAttribute
         .Order_InternalRef.SQLToVB(result.rdoColumns("Order_InternalRef").Value)
         .AKey.SQLToVB(result.rdoColumns("AKey").Value)
         ' The same Type-driven choice applies as for order item rows: image rows fill ImageValue
         ' and the others fill StringValue.
         .Type = result.rdoColumns("Type").Value
         If .Type = GDeclaration.EAttributeType.EImage Then
            If Not IsDBNull(result.rdoColumns("ImageValue").Value) Then .ImageValue = result.rdoColumns("ImageValue").Value
         Else
            .StringValue.SQLToVB(result.rdoColumns("StringValue").Value)
         End If
      End With

   End Sub
   Private Sub InitTicketItemAttributeWithResult(ByVal result As GBasic.GMDBResultSet, _
                                        ByVal BaseType As GBasic.GDeclaration.EDBDriverType, _
                                          ByRef TicketItemAttribute As GTicketItemAttribute)

      With TicketItemAttribute
         .Order_InternalRef.SQLToVB(result.rdoColumns("Order_InternalRef").Value)
         .OrderItemID.SQLToVB(result.rdoColumns("OrderItemID").Value)
         .TicketItemID.SQLToVB(result.rdoColumns("TicketItemID").Value)
         .AKey.SQLToVB(result.rdoColumns("AKey").Value)
         ' Ticket item rows follow the same rule: Type is read before choosing between ImageValue
         ' and StringValue.
         .Type = result.rdoColumns("Type").Value
         If .Type = GDeclaration.EAttributeType.EImage Then
            If Not IsDBNull(result.rdoColumns("ImageValue").Value) Then .ImageValue = result.rdoColumns("ImageValue").Value
         Else
            .StringValue.SQLToVB(result.rdoColumns("StringValue").Value)
         End If
      End With

   End Sub
   
   Private Sub InitContactAttributeWithResult(ByVal result As GBasic.GMDBResultSet, _
                                        ByVal BaseType As GBasic.GDeclaration.EDBDriverType, _
                                          ByRef ContactAttribute As GContactAttribute)

      ' Contact rows have no Type column, so StringValue is always copied.
      With ContactAttribute
         .Contact_CompanyCode.SQLToVB(result.rdoColumns("Contact_CompanyCode").Value)
         .Contact_ContactID.SQLToVB(result.rdoColumns("Contact_ContactID").Value)
         .AKey.SQLToVB(result.rdoColumns("AKey").Value)
         .StringValue.SQLToVB(result.rdoColumns("StringValue").Value)
      End With

   End Sub
   
   ''' <summary>
   ''' Applies limits of 32 for AKey and 128 for StringValue through GGlobal.TruncateString. It is
   ''' called by AddNewContactAttribute before the SQL is built.
   ''' </summary>
   Private Sub TruncateFields(ByRef obj As GContactAttribute)
      With obj
         
         GGlobal.TruncateString(.AKey.Value, 32)
         GGlobal.TruncateString(.StringValue.Value, 128)
         
      End With
   End Sub
   ''' <summary>
   ''' The order item limits are 128 for AKey and 1024 for StringValue, the same as for orders and
   ''' ticket items.
   ''' </summary>
   Private Sub TruncateFields(ByVal obj As GOrderItemAttribute)
      With obj
         
         GGlobal.TruncateString(.AKey.Value, 128)
         GGlobal.TruncateString(.StringValue.Value, 1024)
         
      End With
   End Sub
   ''' <summary>
   ''' Same 128 and 1024 limits as the order item overload.
   ''' </summary>
   Private Sub TruncateFields(ByVal obj As GTicketItemAttribute)
      With obj
         
         GGlobal.TruncateString(.AKey.Value, 128)
         GGlobal.TruncateString(.StringValue.Value, 1024)
         
      End With
   End Sub
   ''' <summary>
   ''' Same 128 and 1024 limits, applied before AddNewOrderAttribute builds its INSERT.
   ''' </summary>
   Private Sub TruncateFields(ByVal obj As GOrderAttribute)
      With obj
         
         GGlobal.TruncateString(.AKey.Value, 128)
         GGlobal.TruncateString(.StringValue.Value, 1024)
         
      End With
   End Sub
   
End Class
