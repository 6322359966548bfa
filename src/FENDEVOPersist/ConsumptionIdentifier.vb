Imports GBasic
Imports GData
Imports GGlobal
Imports FendeVo.FENDEVOPersist

Namespace FENDEVOPersist
''' <summary>
''' Identification information of a consumption action
''' </summary>
''' <remarks></remarks>
Public Class ConsumptionIdentifier

#Region "Members"
    Private _TicketItemId As String
    Private _ReservationId As String
    Private _ACReservationId As String
    Private _PermissionSerialNumber As String
    Private _ACPermissionSerialNumber As String
    Private _IntegrationStatus As GDeclaration.EIntegrationStatus
    Private _MainIdentifier As ConsumptionIdentifier
    Private _ProductId As String
    Private _ConsumerCategoryId As String
    Private _PriceCategoryId As String
    Private _Identification As AbstractIdentification
#End Region

#Region "Properties"

    Public Property TicketItemId As String
        Get
            Return _TicketItemId
        End Get
        Private Set(value As String)
            _TicketItemId = value
        End Set
    End Property

    Public Property ReservationId As String
        Get
            Return _ReservationId
        End Get
        Private Set(value As String)
            _ReservationId = value
        End Set
    End Property

    Public Property ACReservationId As String
        Get
            Return _ACReservationId
        End Get
        Private Set(value As String)
            _ACReservationId = value
        End Set
    End Property

    Public Property PermissionSerialNumber As String
        Get
            Return _PermissionSerialNumber
        End Get
        Private Set(value As String)
            _PermissionSerialNumber = value
        End Set
    End Property

    Public Property ACPermissionSerialNumber As String
        Get
            Return _ACPermissionSerialNumber
        End Get
        Private Set(value As String)
            _ACPermissionSerialNumber = value
        End Set
    End Property

    Public Property IntegrationStatus As GDeclaration.EIntegrationStatus
        Get
            Return _IntegrationStatus
        End Get
        Private Set(value As GDeclaration.EIntegrationStatus)
            _IntegrationStatus = value
        End Set
    End Property

    ''' <summary>
    ''' For bookings with identifications the main identifier contains the identification from which the consumption identifier
    ''' is derived. Is nothing if this is for phase-2-consumption or the consumption identifier is identical to the main identifier
    ''' </summary>
    Public Property MainIdentifier As ConsumptionIdentifier
        Get
            Return _MainIdentifier
        End Get
        Private Set(value As ConsumptionIdentifier)
            _MainIdentifier = value
        End Set
    End Property

    ''' <summary>
    ''' The product id of the order item which was responsible for the creation of the ticketitem and which will be needed to determine
    ''' the service type to process the consumption
    ''' </summary>
    Public Property ProductId As String
        Get
            Return _ProductId
        End Get
        Private Set(value As String)
            _ProductId = value
        End Set
    End Property

    ''' <summary>
    ''' The consumer type identification of the order item which set the value of the ticket item and which will be needed to determine
    ''' the service type to process the consumption
    ''' </summary>
    Public Property ConsumerCategoryId As String
        Get
            Return _ConsumerCategoryId
        End Get
        Private Set(value As String)
            _ConsumerCategoryId = value
        End Set
    End Property

    ''' <summary>
    ''' The price category id of the order item which was responsible for the creation of the ticketitem and which will be needed 
    ''' to determine the service type to process the consumption
    ''' </summary>
    Public Property PriceCategoryId As String
        Get
            Return _PriceCategoryId
        End Get
        Private Set(value As String)
            _PriceCategoryId = value
        End Set
    End Property

    Public Property Identification As AbstractIdentification
        Get
            Return _Identification
        End Get
        Private Set(value As AbstractIdentification)
            _Identification = value
        End Set
    End Property
#End Region


#Region "Functions"

    ''' <summary>
    ''' Retrieves identification data of a ticket item.
    ''' </summary>
    ''' <param name="partner">Partner for which data is retrieved</param>
    ''' <param name="ticketItemId">Id of the ticket item to be checked</param>
    ''' <param name="mdb">FES database connection</param>
    ''' <returns>Identification information of the ticket item</returns>
    Public Shared Function Retrieve(ByVal partner As GPartner, ByVal ticketItemId As String,
                                    ByVal mdb As GBasic.GMDB) As ConsumptionIdentifier
        ' Returns Nothing when the ticket item or its order item cannot be read. MainIdentifier
        ' stays Nothing unless a matching ticket of the main order item is found.
        Dim rc As ConsumptionIdentifier = Nothing
        Dim gOrderItem As New GOrderItem
        Dim gTicketItem As New GTicketItem
        If Not MOrderItem.GetTicketItemData(partner, New GBasic.GBString(ticketItemId), mdb, gOrderItem, gTicketItem) Then
            Return Nothing
        End If
        rc = New ConsumptionIdentifier
        ' Keeps the id as passed by the caller, not a value read back from the database.
        rc.TicketItemId = ticketItemId
        rc.ReservationId = gTicketItem.ReservationNumber.Value
        rc.ACReservationId = gTicketItem.ACReservationNumber.Value
        rc.PermissionSerialNumber = gTicketItem.PermissionSerialNumber.Value
        rc.ACPermissionSerialNumber = gTicketItem.ACPermissionSerialNumber.Value
        rc.IntegrationStatus = gTicketItem.IntegrationStatus
        rc.Identification = AbstractIdentification.GetIdentificationTree(gTicketItem)
        rc.ProductId = gOrderItem.ProductID.Value
        rc.ConsumerCategoryId = gOrderItem.ConsumerCategoryID.Value
        rc.PriceCategoryId = gOrderItem.PriceCategoryID.Value
        rc.MainIdentifier = Nothing
        ' And evaluates both operands. A main order item id of "0" means there is no main item, so
        ' no main identifier is looked up; items without identification are skipped as well.
        If gTicketItem.IdentificationType <> GDeclaration.EIdentificationType.ENone _
            And gOrderItem.MainOrderItemID.Value <> "0" Then
            Dim tickets As New GBasic.GGenericCollection(Of GTicketItem)
            Dim mainOrderItem As New GOrderItem
            ' Searches the tickets of the main order item within the same order. The first ticket
            ' with the same identification text and type becomes the main identifier. A failed
            ' query or no match leaves MainIdentifier Nothing.
            If MOrderItem.GetTicketItemsFromOrderItem(gOrderItem.Order_InternalRef, gOrderItem.MainOrderItemID,
                                                      mdb, tickets) Then
                For Each tick As GTicketItem In tickets
                    If tick.Identification.Value = gTicketItem.Identification.Value AndAlso
                            tick.IdentificationType = gTicketItem.IdentificationType AndAlso
                            MOrderItem.GetOrderItem(partner, gOrderItem.MainOrderItemID, mdb, mainOrderItem) Then
                        rc.MainIdentifier = New ConsumptionIdentifier
                        With rc.MainIdentifier
                            .TicketItemId = tick.TicketItemID.Value
                            .ReservationId = tick.ReservationNumber.Value
                            .ACReservationId = tick.ACReservationNumber.Value
                            .PermissionSerialNumber = tick.PermissionSerialNumber.Value
                            .ACPermissionSerialNumber = tick.ACPermissionSerialNumber.Value
                            .IntegrationStatus = tick.IntegrationStatus
                            .ProductId = mainOrderItem.ProductID.Value
                            .ConsumerCategoryId = mainOrderItem.ConsumerCategoryID.Value
                            .PriceCategoryId = mainOrderItem.PriceCategoryID.Value
                            ' Shares the identification object with rc rather than cloning it; its
                            ' properties are read-only.
                            .Identification = rc.Identification
                            ' The chain is one level deep: a main identifier never has its own
                            ' main identifier.
                            .MainIdentifier = Nothing
                        End With
                        Exit For
                    End If
                Next tick
            End If
        End If
        Return rc
    End Function
#End Region

End Class
End Namespace
