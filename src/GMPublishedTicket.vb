''' <summary>
''' Reads, inserts and deletes PublishedTicket rows by building SQL text and running it through the
''' shared GGlobal.MDB database object; one lookup instead takes a database supplied by the caller.
''' Every read selects the same column list from GetFieldList and copies a row into a
''' GPublishedTicket through InitWithResult, so those two methods and the INSERT in AddNew must name
''' the same columns. Lookups report failure by returning False and filling the shared GGlobal.Error
''' record rather than by raising. Write methods take a GCommit flag: True makes the method begin
''' and end its own transaction on GGlobal.MDB, and False lets it run inside a transaction the
''' caller already holds, which is how DeletePublishedTicketUnlinked reuses Delete.
''' </summary>
Friend Class GMPublishedTicket
	
	
	''' <summary>
	''' Message numbers within the EMPublishedTicket domain of GGlobal.MMessage; ErrNotFound is
	''' looked up when a single-row search matches no row.
	''' </summary>
	Private Enum EMPublishedTicket
		ErrNotFound = 0
	End Enum
	
	''' <summary>
	''' Loads the single row keyed by InternalRef and CompanyCode into PublishedTicket, which must
	''' already be an instance because InitWithResult fills its members in place. Returns True only
	''' when exactly one row comes back.
	''' </summary>
	Public Function Find(ByVal InternalRef As Double, ByVal CompanyCode As GBasic.GBString, ByRef PublishedTicket As GPublishedTicket) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim Sql As String 
		Dim Successfull As Boolean 
		Dim recordCount As Integer
		
		Sql = "SELECT " & GetFieldList
		Sql = Sql & " FROM PublishedTicket"
		Sql = Sql & " WHERE InternalRef=" & InternalRef
		Sql = Sql & " AND CompanyCode" & CompanyCode.VBtoSQLEgal
		
		' ExecuteQueryWithResult is evaluated first, left to right, so recordCount holds the row
		' count by the time it is compared. A query that succeeds with 2 rows still yields False,
		' just as 0 rows does.
		Successfull = GGlobal.MDB.ExecuteQueryWithResult(Sql, result, recordCount) And (recordCount = 1)
		
		If Successfull Then
			InitWithResult(result, GGlobal.MDB.BaseType, PublishedTicket)
		Else
			' Only the no-row case gets the not-found text. A failed query or a duplicate match
			' leaves whatever message GGlobal.Error already held, while the lines below still
			' overwrite class, method, level and info.
			If recordCount = 0 Then
				GGlobal.Error.message.Message = GGlobal.MMessage.FindMessage(GDeclaration.EDomain.EMPublishedTicket, EMPublishedTicket.ErrNotFound)
			End If
			GGlobal.Error.Class = Me.GetType.Name
			GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
			' Information level: a missing row is reported through the shared error record, not
			' raised.
			GGlobal.Error.Level = GBasic.GDeclaration.EErrorLevel.ErrInformation
			GGlobal.Error.Info = InternalRef.ToString
		End If
		
		' Closes the result set on both paths; result stays Nothing if the query never produced
		' one.
		If Not result Is Nothing Then result.Close()
		
		Find = Successfull
	End Function
	
	''' <summary>
	''' Looks up one row by the full partner, contract, price group, ticket and usage key, with the
	''' same exactly-one-row rule and error reporting as the InternalRef lookup.
	''' </summary>
	Public Function Find(ByVal CompanyCode As GBasic.GBString, ByVal Partner_CompanyCode As GBasic.GBString, ByVal Partner_Code As GBasic.GBString, ByVal contract_CompanyCode As GBasic.GBString, ByVal contract_Code As GBasic.GBString, ByVal Ticket_CompanyCode As GBasic.GBString, ByVal Ticket_Code As GBasic.GBString, ByVal TicketUsage As Short, ByVal PriceGroupCompanyCode As GBasic.GBString, ByVal PriceGroupCode As GBasic.GBString, ByRef PublishedTicket As GPublishedTicket) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim Sql As String 
		Dim Successfull As Boolean 
		Dim recordCount As Integer
		
		Sql = "SELECT " & GetFieldList
		Sql = Sql & " FROM PublishedTicket"
		Sql = Sql & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Partner_CompanyCode" & Partner_CompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Partner_Code" & Partner_Code.VBtoSQLEgal
		Sql = Sql & " AND Contract_CompanyCode" & contract_CompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_Code" & contract_Code.VBtoSQLEgal
		Sql = Sql & " AND PriceGroupCompanyCode" & PriceGroupCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND PriceGroupCode" & PriceGroupCode.VBtoSQLEgal
		Sql = Sql & " AND TicketCompanyCode" & Ticket_CompanyCode.VBtoSQLEgal
		Sql = Sql & " AND TicketCode" & Ticket_Code.VBtoSQLEgal
		' TicketUsage is a Short, so it is appended as its plain number.
		Sql = Sql & " AND TicketUsage=" & TicketUsage
		
		Successfull = GGlobal.MDB.ExecuteQueryWithResult(Sql, result, recordCount) And (recordCount = 1)
		
		If Successfull Then
			InitWithResult(result, GGlobal.MDB.BaseType, PublishedTicket)
		Else
			If recordCount = 0 Then
				GGlobal.Error.message.Message = GGlobal.MMessage.FindMessage(GDeclaration.EDomain.EMPublishedTicket, EMPublishedTicket.ErrNotFound)
			End If
			GGlobal.Error.Class = Me.GetType.Name
			GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
			GGlobal.Error.Level = GBasic.GDeclaration.EErrorLevel.ErrInformation
			' Info joins the ticket company and code with a space, but appends the usage directly;
			' company C, code T1 and usage 3 give "C T13".
			GGlobal.Error.Info = Ticket_CompanyCode.Value & " " & Ticket_Code.Value & TicketUsage.ToString
		End If
		If Not result Is Nothing Then result.Close()
		
		Find = Successfull
	End Function
	
	''' <summary>
	''' Appends every row for one partner and contract to Tickets. The collection is not cleared
	''' first, so earlier entries stay, and it must not be Nothing.
	''' </summary>
	Public Function FindAllPublishedTicketByPC(ByVal partnerCompanyCode As GBasic.GBString, ByVal partnerCode As GBasic.GBString, ByVal contractCompanyCode As GBasic.GBString, ByVal contractCode As GBasic.GBString, ByRef Tickets As GCollectionGPublishedTicket) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim PublishedTicket As GPublishedTicket
		Dim Successfull As Boolean
		Dim Sql As String
		Dim recordCount As Integer
		
		Sql = "SELECT " & GetFieldList
		Sql = Sql & " FROM PublishedTicket"
		Sql = Sql & " WHERE Partner_CompanyCode" & partnerCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Partner_Code" & partnerCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_CompanyCode" & contractCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_Code" & contractCode.VBtoSQLEgal
		
		Successfull = GGlobal.MDB.ExecuteQueryWithResult(Sql, result, recordCount)
		' Zero matching rows counts as failure here, so the caller sees False with Tickets
		' unchanged.
		Successfull = Successfull And (recordCount > 0)
		
		If Successfull Then
			Do While Not result.EOF
				' A fresh instance for each row, since InitWithResult overwrites the object it is
				' given; reusing one object would add the same instance repeatedly, holding only
				' the last row's values.
				PublishedTicket = New GPublishedTicket
				InitWithResult(result, GGlobal.MDB.BaseType, PublishedTicket)
				Tickets.Add(PublishedTicket)
				' Advances the cursor; without it EOF is never reached and the loop does not end.
				result.MoveNext()
			Loop 
		Else
			GGlobal.Error.Class = Me.GetType.Name
			GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
			GGlobal.Error.Level = GBasic.GDeclaration.EErrorLevel.ErrInformation
			GGlobal.Error.Info = partnerCompanyCode.Value & " " & partnerCode.Value & " " & contractCode.Value
		End If
		If Not result Is Nothing Then result.Close()
		FindAllPublishedTicketByPC = Successfull
	End Function
	
	'=================================================
	'Description:   find all published ticket by ticket id
	'input :
	'         PartnerCompanyCode : to filter partner company code
	'         PartnerCode        : to filter partner code
	'         ContractCompanyCode : to filter contract company code
	'         ContractCode        : to filter contract code
	'         ProductID           : to filter product id
	'         ConsumerCategoryID  : to filter consumer category id
	'         PriceCategoryID     : to filter price category id
	'Output:  Tickets : collection of ticket
	'return  Boolean : true if success, false otherwise
	'Version : 1.0
	'=================================================
	Public Function FindAllPublishedTicketByTicket(ByVal PartnerCompanyCode As GBasic.GBString, ByVal PartnerCode As GBasic.GBString, ByVal ContractCompanyCode As GBasic.GBString, ByVal ContractCode As GBasic.GBString, ByVal ProductID As GBasic.GBString, ByVal ConsumerCategoryID As GBasic.GBString, ByVal PriceCategoryID As GBasic.GBString, ByRef Tickets As GCollectionGPublishedTicket) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim PublishedTicket As GPublishedTicket
		Dim Successfull As Boolean
		Dim Sql As String
		
		Sql = "SELECT " & GetFieldList
		Sql = Sql & " FROM PublishedTicket"
		Sql = Sql & " WHERE Partner_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_CompanyCode" & ContractCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal
		Sql = Sql & " AND ProductID" & ProductID.VBtoSQLEgal
		Sql = Sql & " AND ConsumerCategoryID" & ConsumerCategoryID.VBtoSQLEgal
		Sql = Sql & " AND PriceCategoryID" & PriceCategoryID.VBtoSQLEgal
		
		' This call returns no row count, so unlike FindAllPublishedTicketByPC zero matches is
		' still success: the method returns True and adds nothing to Tickets.
		Successfull = GGlobal.MDB.ExecuteQueryWithResultNoNbr(Sql, result)
		
		If Successfull Then
			Do While Not result.EOF
				PublishedTicket = New GPublishedTicket
				InitWithResult(result, GGlobal.MDB.BaseType, PublishedTicket)
				Tickets.Add(PublishedTicket)
				result.MoveNext()
			Loop 
		Else
			GGlobal.Error.Class = Me.GetType.Name
			GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
			GGlobal.Error.Level = GBasic.GDeclaration.EErrorLevel.ErrInformation
			GGlobal.Error.Info = PartnerCompanyCode.Value & " " & PartnerCode.Value & " " & ContractCode.Value & " " & PriceCategoryID.Value & " " & ProductID.Value
		End If
		If Not result Is Nothing Then result.Close()
		FindAllPublishedTicketByTicket = Successfull
	End Function
	
	'=================================================
	'Description:   find published ticket by ticket id
	'input :
	'         mdb                : database instance
	'         PartnerCompanyCode : to filter partner company code
	'         PartnerCode        : to filter partner code
	'         ContractCompanyCode : to filter contract company code
	'         ContractCode        : to filter contract code
	'         ProductID           : to filter product id
	'         ConsumerCategoryID  : to filter consumer category id
	'         PriceCategoryID     : to filter price category id
	'Output:  PublishedTicket : published ticket found
	'return  Boolean : true if success, false otherwise
	'Version : 1.0
	'=================================================
	Public Function FindPublishedTicketByTicket(ByVal PartnerCompanyCode As GBasic.GBString, ByVal PartnerCode As GBasic.GBString, ByVal ContractCompanyCode As GBasic.GBString, ByVal ContractCode As GBasic.GBString, ByVal ProductID As GBasic.GBString, ByVal ConsumerCategoryID As GBasic.GBString, ByVal PriceCategoryID As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef PublishedTicket As GPublishedTicket) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim Successfull As Boolean
		Dim Sql As String
		Dim recordCount As Integer
		
		Sql = "SELECT " & GetFieldList
		Sql = Sql & " FROM PublishedTicket"
		Sql = Sql & " WHERE Partner_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_CompanyCode" & ContractCompanyCode.VBtoSQLEgal
		Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal
		Sql = Sql & " AND ProductID" & ProductID.VBtoSQLEgal
		Sql = Sql & " AND ConsumerCategoryID" & ConsumerCategoryID.VBtoSQLEgal
		Sql = Sql & " AND PriceCategoryID" & PriceCategoryID.VBtoSQLEgal
		
		' The query and BaseType come from the mdb argument, while messages and error details
		' still go to GGlobal, so this lookup can run against a database other than GGlobal.MDB.
		Successfull = mdb.ExecuteQueryWithResult(Sql, result, recordCount)
		Successfull = Successfull And (recordCount = 1)
		
		If Successfull Then
			InitWithResult(result, mdb.BaseType, PublishedTicket)
		Else
			If recordCount = 0 Then
				GGlobal.Error.message.Message = GGlobal.MMessage.FindMessage(GDeclaration.EDomain.EMPublishedTicket, EMPublishedTicket.ErrNotFound)
			End If
			GGlobal.Error.Class = Me.GetType.Name
			GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
			GGlobal.Error.Level = GBasic.GDeclaration.EErrorLevel.ErrInformation
			GGlobal.Error.Info = PartnerCompanyCode.Value & " " & PartnerCode.Value & " " & ContractCode.Value & " " & PriceCategoryID.Value & " " & ProductID.Value
		End If
		If Not result Is Nothing Then result.Close()
		FindPublishedTicketByTicket = Successfull
	End Function
	
	''' <summary>
	''' Inserts PublishedTicket as a new row, stamping its insert date first. With GCommit True the
	''' method opens and closes its own transaction; with False it relies on the caller's.
	''' </summary>
	Public Function AddNew(ByVal PublishedTicket As GPublishedTicket, ByVal GCommit As Boolean) As Boolean
		Dim Sql As String
		Dim Successfull As Boolean = True
		
		If GCommit Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		If Successfull Then
			' Sets the backing field on the caller's object, so after the call the object carries
			' the same timestamp that was written; the INSERT below reads it back through
			' InsertDate.
			PublishedTicket.mvarInsertDate.Value = Now
			
			' The column list and the VALUES list are in matching order; adding a column means
			' adding it to both, and to GetFieldList and InitWithResult for reads.
			Sql = "INSERT INTO PublishedTicket(InternalRef,CompanyCode,Partner_CompanyCode,Partner_Code,"
			Sql = Sql & "Contract_CompanyCode,Contract_Code,PriceGroupCompanyCode,PriceGroupCode,TicketCompanyCode,TicketCode,"
			Sql = Sql & "TicketMinUnit,TicketUsage,PriceCategoryID,ProductID,ConsumerCategoryID,ProductCategoryID,ValidityCategoryID,InsertDate,IsControlled)"
			Sql = Sql & "VALUES (" & PublishedTicket.InternalRef.VBtoSQL
			Sql = Sql & "," & PublishedTicket.CompanyCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.Partner_CompanyCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.Partner_Code.VBtoSQL
			Sql = Sql & "," & PublishedTicket.Contract_CompanyCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.Contract_Code.VBtoSQL
			Sql = Sql & "," & PublishedTicket.PriceGroupCompanyCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.PriceGroupCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.TicketCompanyCode.VBtoSQL
			Sql = Sql & "," & PublishedTicket.TicketCode.VBtoSQL
			' TicketMinUnit and TicketUsage are numbers appended as they are, without VBtoSQL.
			Sql = Sql & "," & PublishedTicket.TicketMinUnit
			Sql = Sql & "," & PublishedTicket.TicketUsage
			Sql = Sql & "," & PublishedTicket.PriceCategoryID.VBtoSQL
			Sql = Sql & "," & PublishedTicket.ProductID.VBtoSQL
			Sql = Sql & "," & PublishedTicket.ConsumerCategoryID.VBtoSQL
			Sql = Sql & "," & PublishedTicket.ProductCategoryID.VBtoSQL
			Sql = Sql & "," & PublishedTicket.ValidityCategoryID.VBtoSQL
			' Date and boolean text depend on the driver type, so these two conversions take
			' GGlobal.MDB.BaseType.
			Sql = Sql & "," & PublishedTicket.InsertDate.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
			Sql = Sql & "," & PublishedTicket.IsControlled.VBtoSQL(GGlobal.MDB.BaseType)
			Sql = Sql & ")"
			
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If GCommit Then
			' Hands the outcome of the insert to EndTransaction to close the transaction this
			' method opened.
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		AddNew = Successfull
	End Function
	
	''' <summary>
	''' Deletes one ticket by InternalRef and CompanyCode together with its PublishedProperty rows,
	''' in two statements that share one transaction when GCommit is True.
	''' </summary>
	Public Function Delete(ByVal PublishedTicket As GPublishedTicket, ByVal GCommit As Boolean) As Boolean
		Dim Successfull As Boolean = True
		Dim Sql As String
		
		If GCommit Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		If Successfull Then
			' Property rows go first, keyed by the ticket's InternalRef and CompanyCode; if this
			' step fails, the ticket row is left in place.
			Sql = "DELETE FROM PublishedProperty"
			Sql = Sql & " WHERE PublishedTicket_InternalRef" & PublishedTicket.InternalRef.VBtoSQLEgal
			Sql = Sql & " AND PublishedTicket_CompanyCode" & PublishedTicket.CompanyCode.VBtoSQLEgal
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedTicket"
			Sql = Sql & " WHERE InternalRef" & PublishedTicket.InternalRef.VBtoSQLEgal
			Sql = Sql & " AND CompanyCode" & PublishedTicket.CompanyCode.VBtoSQLEgal
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If GCommit Then
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		Delete = Successfull
	End Function
	
	''' <summary>
	''' Removes every ticket of one contract and their property rows. CompanyCode serves both as the
	''' property rows' ticket company and as the contract company, so only tickets whose contract
	''' company equals that code are matched.
	''' </summary>
	Public Function DeleteAllByContract(ByVal CompanyCode As GBasic.GBString, ByVal ContractCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
		Dim Successfull As Boolean = True
		Dim Sql As String
		
		If GCommit Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		If Successfull Then
			' The property delete finds its tickets through a subquery on PublishedTicket, so it
			' must run before the tickets are deleted; reversed, the subquery would match nothing
			' and the property rows would remain.
			Sql = "DELETE FROM PublishedProperty"
			Sql = Sql & " WHERE PublishedTicket_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND PublishedTicket_InternalRef IN (SELECT InternalRef FROM PublishedTicket"
			Sql = Sql & " WHERE Contract_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal & ")"
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedTicket"
			Sql = Sql & " WHERE Contract_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If GCommit Then
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		DeleteAllByContract = Successfull
	End Function
	
	''' <summary>
	''' Same two-step delete as DeleteAllByContract, keyed by partner instead of contract, with
	''' CompanyCode again used for both the ticket company and the partner company.
	''' </summary>
	Public Function DeleteAllByPartner(ByVal CompanyCode As GBasic.GBString, ByVal PartnerCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
		Dim Successfull As Boolean = True
		Dim Sql As String
		
		If GCommit Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedProperty"
			Sql = Sql & " WHERE PublishedTicket_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND PublishedTicket_InternalRef IN (SELECT InternalRef FROM PublishedTicket"
			Sql = Sql & " WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal & ")"
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedTicket"
			Sql = Sql & " WHERE Partner_CompanyCode" & CompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If GCommit Then
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		DeleteAllByPartner = Successfull
	End Function
	
	''' <summary>
	''' Same two-step delete, matching tickets on both partner and contract. PartnerCompanyCode also
	''' filters PublishedTicket_CompanyCode on the property rows.
	''' </summary>
	Public Function DeleteAllByWPWC(ByVal PartnerCompanyCode As GBasic.GBString, ByVal PartnerCode As GBasic.GBString, ByVal ContractCompanyCode As GBasic.GBString, ByVal ContractCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
		Dim Successfull As Boolean = True
		Dim Sql As String
		
		If GCommit Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedProperty"
			Sql = Sql & " WHERE PublishedTicket_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
			Sql = Sql & " AND PublishedTicket_InternalRef IN (SELECT InternalRef FROM PublishedTicket"
			Sql = Sql & " WHERE Partner_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_CompanyCode" & ContractCompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal & ")"
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If Successfull Then
			Sql = "DELETE FROM PublishedTicket"
			Sql = Sql & " WHERE Partner_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Partner_Code" & PartnerCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_CompanyCode" & ContractCompanyCode.VBtoSQLEgal
			Sql = Sql & " AND Contract_Code" & ContractCode.VBtoSQLEgal
			Successfull = GGlobal.MDB.ExecuteQuery(Sql)
		End If
		
		If GCommit Then
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		DeleteAllByWPWC = Successfull
	End Function
	
	'=================================================
	'Description:   Delete all published ticket that has no matching partner/contract
	'input : 
	'           GCommit : boolean true to commit operation false otherwise
	'Output:  none
	'return  Boolean : true if success, false otherwise
	'Version : 1.0
	'=================================================
	Public Function DeletePublishedTicketUnlinked(ByVal GCommit As Boolean) As Boolean
		Dim result As GBasic.GMDBResultSet = Nothing
		Dim Successfull As Boolean
		Dim Sql As String
		Dim pt As GPublishedTicket
		' Holds key-only GPublishedTicket objects, so the result set can be closed before any
		' delete runs.
		Dim Col As New Collection
		Dim recordCount As Integer
		
		'Select list of ticket not linked
		Sql = "SELECT InternalRef,CompanyCode FROM PublishedTicket WHERE NOT EXISTS"
		' NOT EXISTS keeps tickets with no PartnerContract row matching all four partner and
		' contract columns; a ticket whose partner exists under another contract is still
		' selected.
		Sql = Sql & " (SELECT Partner_CompanyCode, Partner_Code,"
		Sql = Sql & " Contract_CompanyCode, Contract_Code FROM PartnerContract as W"
		Sql = Sql & " WHERE PublishedTicket.Partner_CompanyCode = W.Partner_CompanyCode"
		Sql = Sql & " AND PublishedTicket.Partner_Code = W.Partner_Code"
		Sql = Sql & " AND PublishedTicket.Contract_CompanyCode = W.Contract_CompanyCode"
		Sql = Sql & " AND PublishedTicket.Contract_Code = W.Contract_Code)"
		Successfull = GGlobal.MDB.ExecuteQueryWithResult(Sql, result, recordCount)
		If Successfull Then
			' No unlinked tickets: close and return True without opening a transaction.
			If recordCount > 0 Then
				Do While Not result.EOF
					pt = New GPublishedTicket
					' Only the two key columns are read, which is all that Delete uses.
					pt.InternalRef.SQLToVB(result.rdoColumns("InternalRef").Value)
					pt.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
					Col.Add(pt)
					result.MoveNext()
				Loop 
			Else
				If Not result Is Nothing Then result.Close()
				DeletePublishedTicketUnlinked = Successfull
				Exit Function
			End If
		End If
		
		' Closed before the transaction starts, so no read cursor stays open during the deletes.
		If Not result Is Nothing Then result.Close()
		
		' A transaction is opened only when the select succeeded.
		If GCommit And Successfull Then
			Successfull = GGlobal.MDB.BeginTransaction
		End If
		
		' Each Delete joins this method's transaction through False, so it neither begins nor ends
		' one of its own. The first failure stops the deletes.
		For Each pt In Col
			' With three tickets, if the second Delete returns False, the third is not attempted
			' and EndTransaction receives False.
			If Not Successfull Then Exit For
			Successfull = Delete(pt, False)
		Next 
		
		If GCommit Then
			GGlobal.MDB.EndTransaction(Successfull)
		End If
		
		DeletePublishedTicketUnlinked = Successfull
	End Function
	
	''' <summary>
	''' Column list shared by every SELECT here; each name that InitWithResult reads must appear in
	''' it.
	''' </summary>
	Private Function GetFieldList() As String
		Dim FieldList As String
		
		FieldList = "InternalRef,CompanyCode,Partner_CompanyCode,Partner_Code,Contract_CompanyCode,"
		FieldList = FieldList & "Contract_Code,PriceGroupCompanyCode,PriceGroupCode,TicketCompanyCode,TicketCode,"
		FieldList = FieldList & "TicketMinUnit,TicketUsage,PriceCategoryID,ProductID,ConsumerCategoryID,ProductCategoryID,ValidityCategoryID,InsertDate,IsControlled"
		
		GetFieldList = FieldList
	End Function
	
	''' <summary>
	''' Copies the row at the result set's current position into PublishedTicket, reading each
	''' column by name. The caller positions the cursor and must pass an existing object, since its
	''' members are filled in place.
	''' </summary>
	Private Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, ByVal BaseType As GBasic.GDeclaration.EDBDriverType, ByRef PublishedTicket As GPublishedTicket)
		With PublishedTicket
			.InternalRef.SQLToVB(result.rdoColumns("InternalRef").Value)
			.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
			.Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
			.Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
			.Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
			.Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
			.PriceGroupCompanyCode.SQLToVB(result.rdoColumns("PriceGroupCompanyCode").Value)
			.PriceGroupCode.SQLToVB(result.rdoColumns("PriceGroupCode").Value)
			.TicketCompanyCode.SQLToVB(result.rdoColumns("TicketCompanyCode").Value)
			.TicketCode.SQLToVB(result.rdoColumns("TicketCode").Value)
			' CShort needs a numeric value in Short range; a null or out-of-range value raises an
			' exception instead of giving a default.
			.TicketMinUnit = CShort(result.rdoColumns("TicketMinUnit").Value)
			.TicketUsage = CShort(result.rdoColumns("TicketUsage").Value)
			.PriceCategoryID.SQLToVB(result.rdoColumns("PriceCategoryID").Value)
			.ProductCategoryID.SQLToVB(result.rdoColumns("ProductCategoryID").Value)
			.ValidityCategoryID.SQLToVB(result.rdoColumns("ValidityCategoryID").Value)
			.ProductID.SQLToVB(result.rdoColumns("ProductID").Value)
			.ConsumerCategoryID.SQLToVB(result.rdoColumns("ConsumerCategoryID").Value)
			.InsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)
			.IsControlled.SQLToVB(result.rdoColumns("IsControlled").Value)
		End With
	End Sub
End Class
