''' <summary>
''' Use to deal with GData cache
''' </summary>
Public NotInheritable Class GDataProxy

    ''' <summary>
    ''' Each dictionary caches lookup results under a key made by joining codes with "-". A stored
    ''' Nothing records a lookup that found no row, so the store is not queried again for that key
    ''' until Reset runs.
    ''' </summary>
    Private Shared _partnerContracts As Dictionary(Of String, GPartnerContract) = New Dictionary(Of String, GPartnerContract)
    Private Shared _publishedTickets As Dictionary(Of String, GPublishedTicket) = New Dictionary(Of String, GPublishedTicket)
    Private Shared _partners As Dictionary(Of String, GPartner) = New Dictionary(Of String, GPartner)
    Private Shared _contracts As Dictionary(Of String, GContract) = New Dictionary(Of String, GContract)

    Private Sub New()

    End Sub

    Public Shared Function GetContract(key As GBasic.GCodeAndCompany) As GContract
        ' Wraps the key's plain strings in new GBStrings and delegates, so both overloads share
        ' the same cache entry for each company and code pair.
        Return GetContract(New GBasic.GBString(key.CompanyCode), New GBasic.GBString(key.Code))
    End Function

    Public Shared Function GetContract(CompanyCode As GBasic.GBString, Code As GBasic.GBString) As GContract
        Dim key As String
        ' Company "A" with code "B" gives the key "A-B".
        key = CompanyCode.Value & "-" & Code.Value

        ' Only the first request for a key queries the store. Every later call returns that same
        ' cached instance, even if the database has changed since.
        If Not _contracts.ContainsKey(key) Then
            Dim newContract As GContract

            newContract = New GContract()

            ' On a miss the entry is set to Nothing. ContainsKey still reports that key as
            ' present, so the miss itself is cached.
            If Not GGlobal.MContract.Find(CompanyCode, Code, newContract) Then
                newContract = Nothing
            End If

            _contracts(key) = newContract
        End If

        ' Returns Nothing when no contract was found.
        Return _contracts(key)
    End Function

    Public Shared Function GetPartner(key As GBasic.GCodeAndCompany) As GPartner
        Return GetPartner(New GBasic.GBString(key.CompanyCode), New GBasic.GBString(key.Code))
    End Function

    Public Shared Function GetPartner(CompanyCode As GBasic.GBString, Code As GBasic.GBString) As GPartner
        Dim key As String
        key = CompanyCode.Value & "-" & Code.Value

        ' Uses the same cache-on-first-request pattern as GetContract, with its own dictionary.
        If Not _partners.ContainsKey(key) Then
            Dim newPartner As GPartner

            newPartner = New GPartner()

            If Not GGlobal.MPartner.Find(CompanyCode, Code, newPartner) Then
                newPartner = Nothing
            End If

            _partners(key) = newPartner
        End If

        Return _partners(key)
    End Function

    Public Shared Function GetPartnerContract(partnerKey As GBasic.GCodeAndCompany, contractKey As GBasic.GCodeAndCompany) As GPartnerContract
        Dim key As String
        ' The key joins partner company, partner code, contract company and contract code, so
        ' "P1", "X", "C1", "Y" gives "P1-X-C1-Y".
        key = partnerKey.CompanyCode & "-" & partnerKey.Code & "-" & contractKey.CompanyCode & "-" & contractKey.Code

        If Not _partnerContracts.ContainsKey(key) Then
            Dim newPartnerContract As GPartnerContract

            newPartnerContract = New GPartnerContract()

            If Not GGlobal.MPartnerContract.Find(New GBasic.GBString(partnerKey.CompanyCode), New GBasic.GBString(partnerKey.Code),
                                  New GBasic.GBString(contractKey.CompanyCode), New GBasic.GBString(contractKey.Code), newPartnerContract) Then
                newPartnerContract = Nothing
            End If

            _partnerContracts(key) = newPartnerContract
        End If

        Return _partnerContracts(key)
    End Function

    Public Shared Function GetPublishedTicket(partnerContract As GPartnerContract, productId As String, consumerCategoryId As String, priceCategoryId As String) As GPublishedTicket
        ' Reads the four codes from the partner contract's own fields and delegates. A ticket
        ' reached through a GPartnerContract and one reached through the two keys therefore share
        ' a cache entry.
        With partnerContract
            Return GetPublishedTicket(.Partner_CompanyCode.Value, .Partner_Code.Value, .Contract_CompanyCode.Value, .Contract_Code.Value, productId, consumerCategoryId, priceCategoryId)
        End With
    End Function

    Public Shared Function GetPublishedTicket(partnerKey As GBasic.GCodeAndCompany, contractKey As GBasic.GCodeAndCompany, productId As String, consumerCategoryId As String, priceCategoryId As String) As GPublishedTicket
        Return GetPublishedTicket(partnerKey.CompanyCode, partnerKey.Code, contractKey.CompanyCode, contractKey.Code, productId, consumerCategoryId, priceCategoryId)
    End Function

    Private Shared Function GetPublishedTicket(partner_CompanyCode As String, partner_Code As String, contract_CompanyCode As String, contract_Code As String, productId As String, consumerCategoryId As String, priceCategoryId As String) As GPublishedTicket
        Dim key As String

        ' The key has seven parts, and all seven must match for a cached ticket to be returned.
        key = partner_CompanyCode & "-" & partner_Code & "-" & contract_CompanyCode & "-" & contract_Code & "-" & productId & "-" & consumerCategoryId & "-" & priceCategoryId

        If Not _publishedTickets.ContainsKey(key) Then
            Dim newTicket As GPublishedTicket

            newTicket = New GPublishedTicket()

            ' The lookup always uses the global MDB connection.
            If Not GGlobal.MPublishedTicket.FindPublishedTicketByTicket(New GBasic.GBString(partner_CompanyCode), New GBasic.GBString(partner_Code),
                                                             New GBasic.GBString(contract_CompanyCode), New GBasic.GBString(contract_Code), New GBasic.GBString(productId), New GBasic.GBString(consumerCategoryId), New GBasic.GBString(priceCategoryId),
                                                             GGlobal.MDB, newTicket) Then
                newTicket = Nothing
            End If

            _publishedTickets(key) = newTicket
        End If

        Return _publishedTickets(key)
    End Function

    ''' <summary>
    ''' Replaces the dictionaries with empty ones. This is the only way to drop cached misses.
    ''' </summary>
    Public Shared Sub Reset()
        ' Assigns new dictionaries rather than clearing the old ones, so every lookup after Reset
        ' goes back to the store.
        _partners = New Dictionary(Of String, GPartner)
        _contracts = New Dictionary(Of String, GContract)
        _partnerContracts = New Dictionary(Of String, GPartnerContract)
        _publishedTickets = New Dictionary(Of String, GPublishedTicket)
    End Sub
End Class
