' Represents a partner keyed by CompanyCode and Code, and passes itself or that key to the shared
' GGlobal modules to insert, update, look up and delete the partner and its linked rows
' (contracts, B2B links, published tickets, ticket catalogue, OCC configuration). DeleteCascade
' and CollectUnlinkedData chain several deletions inside one optional transaction on GGlobal.MDB.
' Each step runs only if the previous ones succeeded, and the inner steps are called with GCommit
' False so the commit decision stays with the outer method. MakeItemList builds a display list of
' partners from any query, and Equals compares partners by their key.
Imports GBasic

Public Class GPartner

    ' Private members
    Private mvarCompanyCode As New GBString
    Private mvarCode As New GBString
    Private mvarLabel As New GBString
    Private mvarUserCompanyCode As New GBString
    Private mvarUserCode As New GBString
    Private mvarCashDeskCompanyCode As New GBString
    Private mvarCashDeskCode As New GBString
    Private mvarAnonymous_CompanyCode As New GBString
    Private mvarAnonymous_ContactID As New GBString
    Private mvarType As EPartnerType

    ' Public properties
    Public Property CompanyCode() As GBString
        Get
            Return (mvarCompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarCompanyCode = value
        End Set
    End Property

    Public Property Code() As GBString
        Get
            Return (mvarCode)
        End Get
        Set(ByVal value As GBString)
            mvarCode = value
        End Set
    End Property

    Public Property Label() As GBString
        Get
            Return (mvarLabel)
        End Get
        Set(ByVal value As GBString)
            mvarLabel = value
        End Set
    End Property

    Public Property UserCompanyCode() As GBString
        Get
            Return (mvarUserCompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarUserCompanyCode = value
        End Set
    End Property

    Public Property UserCode() As GBString
        Get
            Return (mvarUserCode)
        End Get
        Set(ByVal value As GBString)
            mvarUserCode = value
        End Set
    End Property

    Public Property CashDeskCompanyCode() As GBString
        Get
            Return (mvarCashDeskCompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarCashDeskCompanyCode = value
        End Set
    End Property

    Public Property CashDeskCode() As GBString
        Get
            Return (mvarCashDeskCode)
        End Get
        Set(ByVal value As GBString)
            mvarCashDeskCode = value
        End Set
    End Property

    Public Property Anonymous_ContactID() As GBString
        Get
            Return (mvarAnonymous_ContactID)
        End Get
        Set(ByVal value As GBString)
            mvarAnonymous_ContactID = value
        End Set
    End Property

    Public Property Anonymous_CompanyCode() As GBString
        Get
            Return (mvarAnonymous_CompanyCode)
        End Get
        Set(ByVal value As GBString)
            mvarAnonymous_CompanyCode = value
        End Set
    End Property

    Public Property Type() As EPartnerType
        Get
            Return (mvarType)
        End Get
        Set(ByVal value As EPartnerType)
            mvarType = value
        End Set
    End Property

    Public Function AddNew(GCommit As Boolean) As Boolean
        Return GGlobal.MPartner.AddNew(Me, GCommit)
    End Function

    Public Function Delete(GCommit As Boolean) As Boolean
        Return GGlobal.MPartner.Delete(Me, GCommit)
    End Function

    Public Function Update(GCommit As Boolean) As Boolean
        Return GGlobal.MPartner.Update(Me, GCommit)
    End Function

    ''' <summary>
    ''' Passes Me as the target of the lookup, and returns the module's Boolean as it is.
    ''' </summary>
    Public Function Find(CompanyCode As GBString, Code As GBString) As Boolean
        Return GGlobal.MPartner.Find(CompanyCode, Code, Me)
    End Function

    Public Function Find(CompanyCode As GBString, Code As GBString, mdb As GMDB) As Boolean
        Return GGlobal.MPartner.Find(CompanyCode, Code, mdb, Me)
    End Function

    ''' <summary>
    ''' Contract lookup by this partner's current key. Unlike GetB2Bs, the result is whatever the
    ''' module returns.
    ''' </summary>
    Public Function GetContracts() As List(Of GPartnerContract)

        Return GGlobal.MPartnerContract.GetContracts(CompanyCode, Code)
    End Function

    Public Function DeleteContracts(GCommit As Boolean) As Boolean
        Return GGlobal.MPartnerContract.Delete(CompanyCode, Code, GCommit)
    End Function
    ''' <summary>
    ''' When the lookup fails, a new empty collection is returned, so callers never get Nothing or a
    ''' partly filled list.
    ''' </summary>
    Public Function GetB2Bs() As GCollectionGPartnerB2B
        Dim b2Bs As New GCollectionGPartnerB2B
        If (GGlobal.MPartnerB2B.GetPartners(CompanyCode, Code, b2Bs)) Then
            Return b2Bs
        Else
            Return (New GCollectionGPartnerB2B)
        End If
    End Function

    Public Function DeleteB2Bs(GCommit As Boolean) As Boolean
        Return (GGlobal.MPartnerB2B.Delete(CompanyCode, Code, GCommit))
    End Function

    Public Function DeleteOCC(GCommit As Boolean) As Boolean
        Return GGlobal.MConfig.DeleteConfigOCC(Me, GCommit)
    End Function

    Public Function DeleteCascade(GCommit As Boolean) As Boolean

        ' Starts True so that, without a transaction, the chain begins at the first deletion.
        Dim bReturn = True

        ' If the transaction cannot be opened, bReturn is False and no deletion runs;
        ' EndTransaction below is still called with False.
        If (GCommit) Then bReturn = GGlobal.MDB.BeginTransaction

        If (bReturn) Then bReturn = DeleteOCC(False)

        If (bReturn) Then bReturn = DeleteB2Bs(False)

        If (bReturn) Then bReturn = DeleteAllPublishedTickets(False)

        If (bReturn) Then bReturn = GGlobal.MTicketCatalogue.Delete(Me, False)

        If (bReturn) Then bReturn = DeleteContracts(False)

        ' The partner row goes last, after every step that deletes rows tied to its key, and any
        ' earlier failure skips it.
        If (bReturn) Then bReturn = GGlobal.MPartner.Delete(Me, False)

        ' Only ends a transaction that this call opened. With GCommit False, the caller owns the
        ' transaction and its outcome.
        If (GCommit) Then GGlobal.MDB.EndTransaction(bReturn)

        Return bReturn

    End Function


    Public Function DeleteAllPublishedTickets(GCommit As Boolean) As Boolean
        Return (GGlobal.MPublishedTicket.DeleteAllByPartner(mvarCompanyCode, mvarCode, GCommit))
    End Function

    Public Function ExistSales() As Boolean
        Return (GGlobal.MOrder.Exist(Me))
    End Function


    ''' <summary>
    ''' None of the three cleanup calls takes a key from this instance, so the result does not
    ''' depend on which partner it is called on.
    ''' </summary>
    Public Function CollectUnlinkedData(GCommit As Boolean) As Boolean
        Dim bReturn As Boolean = True
        If (GCommit) Then bReturn = GGlobal.MDB.BeginTransaction

        If (bReturn) Then
            bReturn = GGlobal.MPartnerContract.DeleteLockUnlinked(False)
        End If

        If (bReturn) Then
            bReturn = GGlobal.MPublishedTicket.DeletePublishedTicketUnlinked(False)
        End If

        If (bReturn) Then
            bReturn = GGlobal.MTicketCatalogue.DeleteTicketCatalogueUnlinked(False)
        End If
        If (GCommit) Then GGlobal.MDB.EndTransaction(bReturn)
        Return bReturn
    End Function
    Public Function GetOrderItemData(OrderItemID As GBString, ByRef Order As GOrder, ByRef OrderItem As GOrderItem) As Boolean
        ' Looks up by this partner's Code and CompanyCode values and the given item id on
        ' GGlobal.MDB. Order and OrderItem are passed ByRef for the module to fill.
        Return (GGlobal.MOrderItem.GetOrderItemData(Me.Code.Value, Me.CompanyCode.Value, OrderItemID.Value, GGlobal.MDB, Order, OrderItem))
    End Function
    Public Function UpdateAnonymousContact(mdb As GMDB, GCommit As Boolean) As Boolean
        Return GGlobal.MPartner.UpdateAnonymousContact(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Shared, so it needs no partner instance. The query must return the columns named by
    ''' CodeField, CompanyCodeField and labelField; if the query fails, the empty list is returned.
    ''' </summary>
    Public Shared Function MakeItemList(IsSortedByCodeAndCompanyCode As Boolean, bDisplayCompanyCode As Boolean, query As String, CodeField As String, CompanyCodeField As String, labelField As String) As GItemList
        Dim partnerList As New GItemList(bDisplayCompanyCode, IsSortedByCodeAndCompanyCode)
        Dim rs As GMDBResultSet = Nothing
        Dim code As New GBString
        Dim companyCode As New GBString

        If (GGlobal.MDB.ExecuteQueryWithResultNoNbr(query, rs)) Then
            Do While (Not rs.EOF)
                ' The code wrapper is reused for the label column further down, after its value
                ' has been copied into the item.
                code.SQLToVB(rs.rdoColumns(CodeField).Value)
                companyCode.SQLToVB(rs.rdoColumns(CompanyCodeField).Value)
                Dim item As New GItem
                item.Code = code.Value
                item.Suffix = companyCode.Value
                Dim width As Integer
                If (bDisplayCompanyCode) Then
                    ' Pad width comes from the raw column text length. For code AB and company 01,
                    ' width is 2 + 4 = 6, so AB-01 becomes 'AB-01 ' and the label becomes 'AB-01
                    ' Name'. Without the company code, width is 3, giving 'AB  Name'. PadRight
                    ' never truncates.
                    width = rs.rdoColumns(CodeField).Value.ToString.Length + 4
                    item.Label = (code.Value & "-" & companyCode.Value).PadRight(width)
                Else
                    width = rs.rdoColumns(CodeField).Value.ToString.Length + 1
                    item.Label = code.Value.PadRight(width)
                End If

                code.SQLToVB(rs.rdoColumns(labelField).Value)
                item.Label += " " & code.Value
                partnerList.Add(item)

                rs.MoveNext()
            Loop
            ' The result set is closed only on the success path, after the last row.
            rs.Close()
        End If

        Return partnerList
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is GPartner Then
            Dim other = CType(obj, GPartner)

            ' Partners are equal when both key values match. Nothing or any other type gives
            ' False, and Label and the other fields are ignored.
            Return (CompanyCode.Value = other.CompanyCode.Value And Code.Value = other.Code.Value)
        Else
            Return False
        End If


    End Function
End Class
