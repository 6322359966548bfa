''' <summary>
''' Holds program-wide state shared across files: the error object, message catalogue, connection
''' GMDB, one manager instance per table, the GB and GDev globals, the GD data global, and two
''' truncation helpers. GGDta and the managers read and replace these fields directly, so swapping
''' MDB in GGDta.ConnectDB changes the connection seen everywhere. TruncateString shortens a string
''' longer than MaxLength, so "abcdef" with 4 becomes "abcd". TruncateDate replaces a date for which
''' IsInfTo against the null GBDate is true with that null value.
''' </summary>
Module GGlobal
    Friend PathFile As String
    Friend [Error] As GBasic.GError
    Friend MMessage As New GBasic.GMMessage
    Friend MDB As New GBasic.GMDB
    Friend MTicketCatalogue As New GMTicketCatalogue
    Friend MPublishedTicket As New GMPublishedTicket
    Friend MPublishedProperty As New GMPublishedProperty
    Friend MContact As New GMContact
    Friend MConfig As New GMConfig
    Friend MContract As New GMContract
    Friend M370WebCashDesk As New GM370WebCashDesk
    Friend MSupportedLanguage As New GMSupportedLanguage
    Friend MSupportedManufacturer As New GMSupportedManufacturer
    Friend MPartner As New GMPartner
	Friend MCounter As New GMCounter
	Friend MPartnerContract As New GMPartnerContract
    Friend MPartnerB2B As New GMPartnerB2B
    Friend MOrderItem As New GMOrderItem
    Friend MAttribute As New GMAttribute
    Friend MOrder As New GMOrder
    Friend GIDTA As New GGDta
	Friend MAddress As New GMAddress
    Friend MAuditLog As New GMAuditLog
    Friend MContractor As New GMContractor
    Friend GBasicGBGlobal_definst As New GBasic.GBGlobal
    Friend GDeviceGDevGlobal_definst As New GDevice.GDevGlobal
    Friend GD As GData.GGData

    Friend Sub TruncateString(ByRef s As String, ByVal MaxLength As Integer)
        If String.IsNullOrEmpty(s) Then
            Return
        End If
        If s.Length <= MaxLength Then
            Return
        End If
        s = s.Substring(0, MaxLength)
    End Sub

    Friend Sub TruncateDate(ByRef d As Date)
        Dim dNull As New GBasic.GBDate
        dNull.SetDateNull()

        Dim dateToCheck As New GBasic.GBDate(d)
        If dateToCheck.IsInfTo(dNull) Then
            d = dNull.Value
        End If
    End Sub
End Module
