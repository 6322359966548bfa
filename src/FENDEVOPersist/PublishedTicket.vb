' Loads the published tickets of a catalog's partner and contract from the database as read-only
' objects, each with its list of key/value properties. Retrieve finds one ticket through
' GGlobal.MPublishedTicket and can then load its properties. RetrieveAll runs a single SQL join of
' tickets and properties and folds each run of rows with the same product, consumer category and
' price category into one ticket. PublishedTicketKey holds the partner, contract and three ids
' that identify a ticket. CatalogKey holds only the four partner and contract codes.
' PublishedProperty is an immutable key/value pair.
Imports JALNORIA.GDevice
Imports JALNORIA.GMdbX

Namespace FENDEVOPersist

    <System.Diagnostics.DebuggerDisplay("{GetDebuggerDisplay(),nq}")>
    Public Class PublishedTicket

        ''' <summary>
        ''' Returns Nothing when the contract has no ticket for this product, consumer category and
        ''' price category. Properties are loaded only at depth FullObjectTree, otherwise Properties
        ''' stays empty.
        ''' </summary>
        Public Shared Function Retrieve(catalog As CatalogDefinition, productId As String, consumerCategoryId As String, priceCategoryId As String, depth As PersistenceDepthEnum, mdb As GBasic.GMDB) As PublishedTicket
            Dim dbTicket As New GPublishedTicket()

            ' The lookup key is the catalog's partner and contract codes plus the three ids, each
            ' wrapped in a GBString. A False result means no match, and the caller gets Nothing
            ' rather than an exception.
            If Not GGlobal.MPublishedTicket.FindPublishedTicketByTicket(New GBasic.GBString(catalog.PartnerCompanyCode), New GBasic.GBString(catalog.PartnerCode), New GBasic.GBString(catalog.ContractCompanyCode), New GBasic.GBString(catalog.ContractCode), New GBasic.GBString(productId), New GBasic.GBString(consumerCategoryId), New GBasic.GBString(priceCategoryId), mdb, dbTicket) Then
                Return Nothing
            End If

            Dim result = New PublishedTicket(dbTicket)

            If depth = PersistenceDepthEnum.FullObjectTree Then
                ' Only this depth reads properties, which costs a second database call through the
                ' loaded ticket.
                Dim gProperties = dbTicket.GetProperties(mdb)

                ' If GetProperties returns Nothing, the ticket is still returned, with an empty
                ' Properties list.
                If gProperties IsNot Nothing Then
                    For Each gProperty As GPublishedProperty In gProperties
                        result._properties.Add(New PublishedProperty(gProperty.PKey.Value, gProperty.PValue.Value))
                    Next
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns every ticket of the catalog's contract, each with all its properties, from one
        ''' query. When no rows match, the result is an empty sequence, never Nothing. A failed
        ''' query raises DatabaseException.
        ''' </summary>
        Public Shared Function RetrieveAll(catalog As CatalogDefinition, mdb As GBasic.GMDB) As IEnumerable(Of PublishedTicket)
            Dim result As New List(Of PublishedTicket)
            Dim resultSet As GBasic.GMDBResultSet = Nothing

            ' Sets the shared error context (class, method and contract codes) before the query
            ' runs.
            GGlobal.Error.Class = "PublishedTicket"
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            GGlobal.Error.Info = $"{catalog.ContractCompanyCode} {catalog.ContractCode}"

            Dim query As String = "SELECT *"
            ' The LEFT JOIN keeps tickets that have no properties: such a ticket yields one row
            ' with null property columns. A ticket with n properties yields n rows, each repeating
            ' the ticket columns.
            query &= " FROM PublishedTicket as T LEFT JOIN PublishedProperty as P ON (T.InternalRef = P.PublishedTicket_InternalRef)"

            ' Nothing follows the column name, so VBtoSQLEgal's result must supply both the
            ' comparison and the value.
            query &= $" WHERE T.Partner_CompanyCode{GBasic.GBString.VBtoSQLEgal(catalog.PartnerCompanyCode)}"
            query &= $" AND T.Partner_Code{GBasic.GBString.VBtoSQLEgal(catalog.PartnerCode)}"
            query &= $" AND T.Contract_CompanyCode{GBasic.GBString.VBtoSQLEgal(catalog.ContractCompanyCode)}"
            query &= $" AND T.Contract_Code{GBasic.GBString.VBtoSQLEgal(catalog.ContractCode)}"
            ' This ordering is required. The loop below only merges adjacent rows, so unsorted
            ' rows for one ticket would be split into duplicate tickets. Partner and contract need
            ' no ordering because the WHERE clause fixes them.
            query &= " ORDER BY T.ProductID, T.ConsumerCategoryID, T.PriceCategoryID"

            Try
                If Not mdb.ExecuteQueryWithResultNoNbr(query, resultSet) Then
                    ' The error text comes from the global GB error. The Finally block still
                    ' closes the result set.
                    Throw New DatabaseException(GGlobal.GBasicGBGlobal_definst.GB.Error)
                End If

                If resultSet.EOF Then
                    ' This early return also runs the Finally block, so the empty result set is
                    ' closed.
                    Return Enumerable.Empty(Of PublishedTicket)
                End If

                ' Nothing here is the default structure with all fields Nothing. The ticket Is
                ' Nothing test on the first pass ensures a ticket is created even if the first key
                ' happened to equal that default.
                Dim prevKey As PublishedTicketKey = Nothing
                Dim ticket As PublishedTicket = Nothing

                While Not resultSet.EOF
                    ' The partner and contract parts come from the catalog and are the same on
                    ' every row, so only the three ids can differ between keys.
                    Dim currentKey As New PublishedTicketKey(catalog,
                                                      GBasic.GBString.ConvertFromSQL(resultSet.rdoColumns("ProductID").Value),
                                                      GBasic.GBString.ConvertFromSQL(resultSet.rdoColumns("ConsumerCategoryID").Value),
                                                      GBasic.GBString.ConvertFromSQL(resultSet.rdoColumns("PriceCategoryID").Value))

                    ' Structure equality compares all seven fields by value. Example: rows
                    ' (P1,A,X,k1), (P1,A,X,k2), (P2,A,X,no key) give two tickets, P1 with
                    ' properties k1 and k2 and P2 with none.
                    If ticket Is Nothing OrElse Not currentKey.Equals(prevKey) Then
                        ' The ticket's fields are read from the first row of its run; the repeated
                        ' ticket columns in later rows are not read again.
                        ticket = New PublishedTicket(resultSet)
                        prevKey = currentKey
                        result.Add(ticket)
                    End If

                    If currentKey.Equals(prevKey) Then
                        Dim prop As New PublishedProperty(GBasic.GBString.ConvertFromSQL(resultSet.rdoColumns("PKey").Value), GBasic.GBString.ConvertFromSQL(resultSet.rdoColumns("PValue").Value))
                        ' A row whose property key comes back empty adds nothing, so a ticket
                        ' whose only row came from the outer join keeps an empty list.
                        If Not String.IsNullOrEmpty(prop.Key) Then
                            ticket._properties.Add(prop)
                        End If
                    End If

                    resultSet.MoveNext()
                End While
            Finally
                ' Runs on success, on early return and on exception. The Nothing check covers a
                ' query call that never assigned the result set.
                If resultSet IsNot Nothing Then resultSet.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' All fields are set only through the private setters called by the two constructors, so
        ''' callers cannot change a loaded ticket.
        ''' </summary>
        Private _productId As String
        Private _consumerCategoryId As String
        Private _priceCategoryId As String
        Private _productCategoryId As String
        Private _validityCategoryId As String
        Private _ticketCompanyCode As String
        Private _ticketCode As String
        Private _ticketMinUnit As Short
        Private _ticketUsage As Short
        Private _priceGroupCompanyCode As String
        Private _priceGroupCode As String
        Private _isControlled As Boolean

        Public Property ProductId As String
            Get
                Return _productId
            End Get
            Private Set(value As String)
                _productId = value
            End Set
        End Property

        Public Property ConsumerCategoryId As String
            Get
                Return _consumerCategoryId
            End Get
            Private Set(value As String)
                _consumerCategoryId = value
            End Set
        End Property

        Public Property PriceCategoryId As String
            Get
                Return _priceCategoryId
            End Get
            Private Set(value As String)
                _priceCategoryId = value
            End Set
        End Property

        Public Property ProductCategoryId As String
            Get
                Return _productCategoryId
            End Get
            Private Set(value As String)
                _productCategoryId = value
            End Set
        End Property

        Public Property ValidityCategoryId As String
            Get
                Return _validityCategoryId
            End Get
            Private Set(value As String)
                _validityCategoryId = value
            End Set
        End Property

        Public Property TicketCompanyCode As String
            Get
                Return _ticketCompanyCode
            End Get
            Private Set(value As String)
                _ticketCompanyCode = value
            End Set
        End Property

        Public Property TicketCode As String
            Get
                Return _ticketCode
            End Get
            Private Set(value As String)
                _ticketCode = value
            End Set
        End Property

        Public Property TicketMinUnit As Short
            Get
                Return _ticketMinUnit
            End Get
            Private Set(value As Short)
                _ticketMinUnit = value
            End Set
        End Property

        Public Property TicketUsage As Short
            Get
                Return _ticketUsage
            End Get
            Private Set(value As Short)
                _ticketUsage = value
            End Set
        End Property

        Public Property PriceGroupCompanyCode As String
            Get
                Return _priceGroupCompanyCode
            End Get
            Private Set(value As String)
                _priceGroupCompanyCode = value
            End Set
        End Property

        Public Property PriceGroupCode As String
            Get
                Return _priceGroupCode
            End Get
            Private Set(value As String)
                _priceGroupCode = value
            End Set
        End Property

        Public Property IsControlled As Boolean
            Get
                Return _isControlled
            End Get
            Private Set(value As Boolean)
                _isControlled = value
            End Set
        End Property

        ''' <summary>
        ''' Filled only by Retrieve and RetrieveAll after construction; Properties exposes it as an
        ''' IEnumerable.
        ''' </summary>
        Private ReadOnly _properties As New List(Of PublishedProperty)

        Public ReadOnly Property Properties As IEnumerable(Of PublishedProperty)
            Get
                Return _properties
            End Get
        End Property

        ''' <summary>
        ''' Used by Retrieve. Most fields are unwrapped through .Value, while TicketMinUnit and
        ''' TicketUsage are assigned directly.
        ''' </summary>
        Private Sub New(pt As GPublishedTicket)
            ProductId = pt.ProductID.Value
            ConsumerCategoryId = pt.ConsumerCategoryID.Value
            PriceCategoryId = pt.PriceCategoryID.Value
            ProductCategoryId = pt.ProductCategoryID.Value
            ValidityCategoryId = pt.ValidityCategoryID.Value
            TicketCompanyCode = pt.TicketCompanyCode.Value
            TicketCode = pt.TicketCode.Value
            TicketMinUnit = pt.TicketMinUnit
            TicketUsage = pt.TicketUsage
            PriceGroupCompanyCode = pt.PriceGroupCompanyCode.Value
            PriceGroupCode = pt.PriceGroupCode.Value
            IsControlled = pt.IsControlled.Value
        End Sub

        ''' <summary>
        ''' Used by RetrieveAll. It reads only ticket columns from the current row, so the set must
        ''' be positioned on a row, not at EOF. Property columns are handled by the caller.
        ''' </summary>
        Private Sub New(result As GBasic.GMDBResultSet)
            ProductId = GBasic.GBString.ConvertFromSQL(result.rdoColumns("ProductID").Value)
            ConsumerCategoryId = GBasic.GBString.ConvertFromSQL(result.rdoColumns("ConsumerCategoryID").Value)
            PriceCategoryId = GBasic.GBString.ConvertFromSQL(result.rdoColumns("PriceCategoryID").Value)
            ProductCategoryId = GBasic.GBString.ConvertFromSQL(result.rdoColumns("ProductCategoryID").Value)
            ValidityCategoryId = GBasic.GBString.ConvertFromSQL(result.rdoColumns("ValidityCategoryID").Value)
            TicketCompanyCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("TicketCompanyCode").Value)
            TicketCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("TicketCode").Value)
            TicketMinUnit = CShort(result.rdoColumns("TicketMinUnit").Value)
            TicketUsage = CShort(result.rdoColumns("TicketUsage").Value)
            PriceGroupCompanyCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("PriceGroupCompanyCode").Value)
            PriceGroupCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("PriceGroupCode").Value)
            IsControlled = GBasic.GBBoolean.ConvertFromSQL(result.rdoColumns("IsControlled").Value)
        End Sub

        ''' <summary>
        ''' Shows only the product id in the debugger, so tickets that differ only by consumer or
        ''' price category look the same there.
        ''' </summary>
        Private Function GetDebuggerDisplay() As String
            Return ProductId
        End Function

    End Class

    ''' <summary>
    ''' Groups the four partner and contract codes of a CatalogDefinition. The structure has no
    ''' Equals override, so two keys are equal when all four strings are equal.
    ''' </summary>
    Public Structure CatalogKey
        Public Sub New(catalog As CatalogDefinition)
            Me.New(catalog.PartnerCompanyCode, catalog.PartnerCode, catalog.ContractCompanyCode, catalog.ContractCode)
        End Sub

        Public Sub New(partnerCompanyCode As String, partnerCode As String, contractCompanyCode As String, contractCode As String)
            Me.PartnerCompanyCode = partnerCompanyCode
            Me.PartnerCode = partnerCode
            Me.ContractCompanyCode = contractCompanyCode
            Me.ContractCode = contractCode
        End Sub

        Public ReadOnly PartnerCompanyCode As String
        Public ReadOnly PartnerCode As String
        Public ReadOnly ContractCompanyCode As String
        Public ReadOnly ContractCode As String
    End Structure

    ''' <summary>
    ''' Identifies one ticket. Two keys are equal only if all seven fields match, which is how
    ''' RetrieveAll detects the start of a new ticket.
    ''' </summary>
    Public Structure PublishedTicketKey
        ''' <summary>
        ''' Unlike the other constructors, this one takes the partner codes from a GPartner rather
        ''' than from the catalog; only the contract codes come from the catalog.
        ''' </summary>
        Public Sub New(partner As GPartner, catalog As CatalogDefinition, productId As String, consumerCategoryId As String, priceCategoryId As String)
            Me.PartnerCompanyCode = partner.CompanyCode.Value
            Me.PartnerCode = partner.Code.Value
            Me.ContractCompanyCode = catalog.ContractCompanyCode
            Me.ContractCode = catalog.ContractCode
            Me.ProductId = productId
            Me.PriceCategoryId = priceCategoryId
            Me.ConsumerCategoryId = consumerCategoryId
        End Sub

        Public Sub New(catalog As CatalogDefinition, productId As String, consumerCategoryId As String, priceCategoryId As String)
            Me.PartnerCompanyCode = catalog.PartnerCompanyCode
            Me.PartnerCode = catalog.PartnerCode
            Me.ContractCompanyCode = catalog.ContractCompanyCode
            Me.ContractCode = catalog.ContractCode
            Me.ProductId = productId
            Me.PriceCategoryId = priceCategoryId
            Me.ConsumerCategoryId = consumerCategoryId
        End Sub

        ''' <summary>
        ''' With the same catalog, this gives the key that RetrieveAll built for the ticket's rows.
        ''' </summary>
        Public Sub New(catalog As CatalogDefinition, ticket As PublishedTicket)
            Me.PartnerCompanyCode = catalog.PartnerCompanyCode
            Me.PartnerCode = catalog.PartnerCode
            Me.ContractCompanyCode = catalog.ContractCompanyCode
            Me.ContractCode = catalog.ContractCode
            Me.ProductId = ticket.ProductId
            Me.PriceCategoryId = ticket.PriceCategoryId
            Me.ConsumerCategoryId = ticket.ConsumerCategoryId
        End Sub

        Public ReadOnly PartnerCode As String
        Public ReadOnly PartnerCompanyCode As String
        Public ReadOnly ContractCode As String
        Public ReadOnly ContractCompanyCode As String
        Public ReadOnly ProductId As String
        Public ReadOnly PriceCategoryId As String
        Public ReadOnly ConsumerCategoryId As String
    End Structure

    <System.Diagnostics.DebuggerDisplay("{GetDebuggerDisplay(),nq}")>
    Public Class PublishedProperty

        ''' <summary>
        ''' Both values are stored as given, with no check for Nothing.
        ''' </summary>
        Public Sub New(key As String, value As String)
            _Key = key
            _Value = value
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return _Value
            End Get
        End Property

        Private _Key As String
        Private _Value As String

        Public Overrides Function ToString() As String
            ' Example: key Color and value Red give Key='Color', Value='Red'.
            Return $"Key='{Key}', Value='{Value}'"
        End Function

        Private Function GetDebuggerDisplay() As String
            Return ToString()
        End Function

    End Class

End Namespace
