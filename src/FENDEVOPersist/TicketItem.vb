' Holds one ticket item as a standalone object: its ids, reservation and permission numbers, error
' state, cancelation flag, identification and typed attributes. GetTicketItemTree fills one from a
' stored GTicketItem and queries the database for attributes only at full depth. Clone gives a
' copy whose identification and attributes are new objects. UpdateCancelationData passes a
' cancelation for a ticket item id on to MOrderItem.
Imports GBasic
Imports GData
Imports GGlobal

Namespace FENDEVOPersist
Public Class TicketItem

#Region "Properties"

  Public Property Id As String = ""

  Public Property Identification As AbstractIdentification = Nothing

  Public Property ContactId As String = ""

  ''' <summary>
  ''' The list reference cannot be replaced, only its contents changed, which is why
  ''' GetTicketItemTree and Clone add to it.
  ''' </summary>
  Public ReadOnly Property Attributes As New List(Of AbstractAttribute)

  Public Property PermissionSerialNumber As String = ""

  Public Property ACPermissionSerialNumber As String = ""

  Public Property ReservationNumber As String = ""

  Public Property ACReservationNumber As String = ""

  Public Property ErrorCode As Integer = 0

  Public Property ErrorMessage As String = ""

  Public Property TicketNumber As Integer = 0


  Public Property IntegrationStatus As GDeclaration.EIntegrationStatus = GDeclaration.EIntegrationStatus.ENone

  Public Property IsCanceled As Boolean

  ''' <summary>
  ''' Successful only when ErrorCode is exactly 0; any other value, including a negative one, counts
  ''' as failure.
  ''' </summary>
  Public ReadOnly Property SuccessfulFlag() As Boolean
    Get
      Return Me.ErrorCode = 0
    End Get
  End Property

  Public ReadOnly Property IsBookingWithoutIdentification() As Boolean
    Get
      ' True whenever GetIdentificationTree found no identification type or an empty
      ' identification text.
      Return Me.Identification Is Nothing
    End Get
  End Property

  Public Property Photo() As Byte()

#End Region

#Region "SharedFn"

  Public Shared Function UpdateCancelationData(ByVal partner As GPartner, ByVal ticketItemId As String, ByVal mdb As GBasic.GMDB, ByVal commit As Boolean) As Boolean
    ' The commit flag goes unchanged to MOrderItem.SetCancelationData, and its Boolean result is
    ' returned as is.
    Return MOrderItem.SetCancelationData(partner, New GBString(ticketItemId), mdb, commit)
  End Function

  ''' <summary>
  ''' Attributes are read only for FullObjectTree; at any other depth the item comes back with an
  ''' empty Attributes list. A failed attribute query is not reported and also leaves the list
  ''' empty.
  ''' </summary>
  Friend Shared Function GetTicketItemTree(ByVal ticketItem As GTicketItem, ByVal depth As PersistenceDepthEnum,
                                           ByVal mdb As GBasic.GMDB) As TicketItem
    Dim rc As New TicketItem
    With rc
      .Id = ticketItem.TicketItemID.Value
      ' Nothing when the stored item has no usable identification, which makes
      ' IsBookingWithoutIdentification true.
      .Identification = AbstractIdentification.GetIdentificationTree(ticketItem)
      .ContactId = ticketItem.Contact_ContactID.Value
      .PermissionSerialNumber = ticketItem.PermissionSerialNumber.Value
      .ACPermissionSerialNumber = ticketItem.ACPermissionSerialNumber.Value
      ' IsCanceled reads the stored flag's Value.
      .IsCanceled = ticketItem.IsCanceled.Value
      .ReservationNumber = ticketItem.ReservationNumber.Value
      .ACReservationNumber = ticketItem.ACReservationNumber.Value
      .ErrorCode = ticketItem.ErrorCode
      .ErrorMessage = ticketItem.ErrorMessage.Value
      .TicketNumber = ticketItem.TicketNumber
      .IntegrationStatus = ticketItem.IntegrationStatus
      Dim aAttributes As New GBasic.GGenericCollection(Of GTicketItemAttribute)
      If depth = PersistenceDepthEnum.FullObjectTree Then
        If ticketItem.GetAllAttributes(mdb, aAttributes) Then
          If Not aAttributes Is Nothing Then
            For Each aAttribute As GTicketItemAttribute In aAttributes
              Dim absAttr As AbstractAttribute = AbstractAttribute.GetAttributeTree(aAttribute.Type,
                                                                                    aAttribute.AKey.Value,
                                                                                    aAttribute.StringValue.Value,
                                                                                    aAttribute.ImageValue)
              ' Attributes that GetAttributeTree cannot build are dropped without notice: failed
              ' parses, EBinary and unknown types.
              If Not absAttr Is Nothing Then .Attributes.Add(absAttr)
            Next aAttribute
          End If
        End If
      End If
    End With
    Return rc
  End Function

#End Region

#Region "ctor"

  Public Sub New()
    'do nothing;
  End Sub

#End Region

#Region "Functions"
  ''' <summary>
  ''' Photo is not copied, so the clone's Photo is Nothing.
  ''' </summary>
  Public Function Clone() As TicketItem
    Dim rc As New TicketItem
    rc.Id = Me.Id
    rc.ContactId = Me.ContactId
    rc.PermissionSerialNumber = Me.PermissionSerialNumber
    rc.ACPermissionSerialNumber = Me.ACPermissionSerialNumber
    rc.ReservationNumber = Me.ReservationNumber
    rc.ACReservationNumber = Me.ACReservationNumber
    rc.ErrorCode = Me.ErrorCode
    rc.ErrorMessage = Me.ErrorMessage
    rc.TicketNumber = Me.TicketNumber
    rc.IntegrationStatus = Me.IntegrationStatus
    rc.IsCanceled = Me.IsCanceled
    ' The identification is cloned rather than shared; when it is Nothing, the clone keeps its
    ' default of Nothing.
    If Not Me.Identification Is Nothing Then rc.Identification = Me.Identification.Clone
    ' Each attribute is copied through its own Clone, keeping list order; byte arrays inside image
    ' and binary attributes are still shared.
    rc.Attributes.AddRange(From attr As AbstractAttribute In Me.Attributes Select clonedAttr = attr.Clone)

    Return rc
  End Function

#End Region

End Class
End Namespace
