''' <summary>
''' A ticket inside an order: its identification, its reservation numbers and the outcome of its
''' integration. Update, delete and attribute reads go through GGlobal.MOrderItem and
''' GGlobal.MAttribute.
''' </summary>
Public Class GTicketItem
    ''' <summary>
    ''' Internal reference identifying the order
    ''' </summary>
    Private mvarOrder_InternalRef As New GBasic.GBString

    ''' <summary>
    ''' ID allowing to identify the ticket in a list of tickets
    ''' </summary>
    Private mvarOrderItemID As New GBasic.GBString

    ''' <summary>
    ''' any ID allowing to identify the ticket in a list of tickets
    ''' </summary>
    Private mvarTicketItemID As New GBasic.GBString

    ''' <summary>
    ''' Company code of the contact
    ''' </summary>
    Private mvarContact_CompanyCode As New GBasic.GBString

    ''' <summary>
    ''' ID of the contact
    ''' </summary>
    Private mvarContact_ContactID As New GBasic.GBString

    ''' <summary>
    ''' Flag tagging if the ticket is canceled
    ''' </summary>
    Private mvarIsCanceled As New GBasic.GBBoolean

    ''' <summary>
    ''' Ticket number
    ''' </summary>
    Private mvarTicketNumber As Int32

    Private mvarIdentification As New GBasic.GBString
    ''' <summary>
    ''' Defaults to ENone, so IsBookingWithoutDataCarrier is True until a type is set.
    ''' </summary>
    Private mvarIdentificationType As GDeclaration.EIdentificationType = GDeclaration.EIdentificationType.ENone

    ''' <summary>
    ''' Internal reservation identifier
    ''' </summary>
    Private mvarReservationNumber As New GBasic.GBString

    ''' <summary>
    ''' Third integrator reservation identifier / Nummer de reservación / Numéro de réservation
    ''' </summary>
    Private mvarACReservationNumber As New GBasic.GBString

    ''' <summary>
    ''' Internal permission serial number
    ''' </summary>
    Private mvarPermissionSerialNumber As New GBasic.GBString

    ''' <summary>
    ''' Third integrator permission serial number
    ''' </summary>
    Private mvarACPermissionSerialNumber As New GBasic.GBString

    ''' <summary>
    ''' Integration Status :
    ''' 1 - Integration is not completed on the CRM, several integrations may be attempted before getting the ticket on a Third integrator
    ''' 2 - Integration in progress, symbolize any attempts to get a reservation on a Third integrator
    ''' 3 - Integration ok, ticket reserved if integrator if flag available is activated, ticket paid &amp; booked if flag available is off
    ''' 4 - reservation counter rollback completed
    ''' 5 - reservation counter rollback failed
    ''' </summary>
    Private mvarIntegrationStatus As GDeclaration.EIntegrationStatus

    ''' <summary>
    ''' Integration error code, 0 if no error, else error code returned by integrator
    ''' </summary>
    Private mvarErrorCode As Integer

    ''' <summary>
    ''' Integration error message, empty if no error, else error message returned by integrator
    ''' </summary>
    Private mvarErrorMessage As New GBasic.GBString


    ''' <summary>
    ''' True when the ticket has no identification type (booking without data carrier)
    ''' </summary>
    Public ReadOnly Property IsBookingWithoutDataCarrier As Boolean
        Get
            ' Depends only on the type. A ticket with Identification filled in but type ENone
            ' still counts as having no data carrier.
            Return IdentificationType = GDeclaration.EIdentificationType.ENone
        End Get
    End Property


    ''' <summary>
    ''' Internal reference identifying the order
    ''' </summary>
    Public Property Order_InternalRef As GBasic.GBString
        Get
            Return mvarOrder_InternalRef
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarOrder_InternalRef = value
        End Set
    End Property

    ''' <summary>
    ''' Internal ID allowing to identify the ticket. Not suited for an API integration
    ''' </summary>
    Public Property OrderItemID As GBasic.GBString
        Get
            Return mvarOrderItemID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarOrderItemID = value
        End Set
    End Property

    ''' <summary>
    ''' Any ID allowing to identify the ticket. Suited for an API integration
    ''' </summary>
    Public Property TicketItemID As GBasic.GBString
        Get
            Return mvarTicketItemID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarTicketItemID = value
        End Set
    End Property

    ''' <summary>
    ''' Company code of the contact
    ''' </summary>
    Public Property Contact_CompanyCode As GBasic.GBString
        Get
            Return mvarContact_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContact_CompanyCode = value
        End Set
    End Property

    ''' <summary>
    ''' ID of the contact
    ''' </summary>
    Public Property Contact_ContactID As GBasic.GBString
        Get
            Return mvarContact_ContactID
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContact_ContactID = value
        End Set
    End Property

    ''' <summary>
    ''' Flag tagging if the ticket is canceled
    ''' </summary>
    Public Property IsCanceled As GBasic.GBBoolean
        Get
            Return mvarIsCanceled
        End Get
        Set(ByVal value As GBasic.GBBoolean)
            mvarIsCanceled = value
        End Set
    End Property

    ''' <summary>
    ''' Ticket number
    ''' </summary>
    Public Property TicketNumber As Int32
        Get
            Return mvarTicketNumber
        End Get
        Set(ByVal value As Int32)
            mvarTicketNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Identification number (barcode, magnetic code,...) printed on the ticket
    ''' </summary>
    Public Property Identification As GBasic.GBString
        Get
            Return mvarIdentification
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarIdentification = value
        End Set
    End Property

    ''' <summary>
    ''' Kind of code held in Identification. ENone means the ticket has no data carrier.
    ''' </summary>
    Public Property IdentificationType As GDeclaration.EIdentificationType
        Get
            Return mvarIdentificationType
        End Get
        Set(ByVal value As GDeclaration.EIdentificationType)
            mvarIdentificationType = value
        End Set
    End Property

    ''' <summary>
    ''' Internal reservation identifier
    ''' </summary>
    Public Property ReservationNumber As GBasic.GBString
        Get
            Return mvarReservationNumber
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarReservationNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Third integrator reservation identifier / Nummer de reservación / Numéro de réservation
    ''' </summary>
    Public Property ACReservationNumber As GBasic.GBString
        Get
            Return mvarACReservationNumber
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarACReservationNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Internal serial number. The third integrator's serial number is kept separately in
    ''' ACPermissionSerialNumber.
    ''' </summary>
    Public Property PermissionSerialNumber As GBasic.GBString
        Get
            Return mvarPermissionSerialNumber
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPermissionSerialNumber = value
        End Set
    End Property

    Public Property ACPermissionSerialNumber As GBasic.GBString
        Get
            Return mvarACPermissionSerialNumber
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarACPermissionSerialNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Integration Status :
    ''' 1 - Integration is not completed on the CRM, several integrations may be attempted before getting the ticket on a Third integrator
    ''' 2 - Integration in progress, symbolize any attempts to get a reservation on a Third integrator
    ''' 3 - Integration ok, ticket reserved if integrator if flag available is activated, ticket paid &amp; booked if flag available is off
    ''' 4 - reservation counter rollback completed
    ''' 5 - reservation counter rollback failed
    ''' </summary>
    Public Property IntegrationStatus As GDeclaration.EIntegrationStatus
        Get
            Return mvarIntegrationStatus
        End Get
        Set(ByVal value As GDeclaration.EIntegrationStatus)
            mvarIntegrationStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Integration error code : 0 when no error
    ''' </summary>
    Public Property ErrorCode As Integer
        Get
            Return mvarErrorCode
        End Get
        Set(ByVal value As Integer)
            mvarErrorCode = value
        End Set
    End Property

    ''' <summary>
    ''' Integration error message : empty when no error
    ''' </summary>
    Public Property ErrorMessage As GBasic.GBString
        Get
            Return mvarErrorMessage
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' True whenever ErrorCode is 0, whatever IntegrationStatus or ErrorMessage hold. A new item
    ''' starts at 0, so it reports success before any integration attempt.
    ''' </summary>
    Public ReadOnly Property SuccessfulFlag() As Boolean
        Get
            Return ErrorCode = 0
        End Get
    End Property

    ''' <summary>
    ''' Unlike Update, there is no overload that takes a connection. GCommit is passed to the
    ''' manager unchanged.
    ''' </summary>
    Public Function Delete(GCommit As Boolean) As Boolean
        Delete = GGlobal.MOrderItem.DeleteTicketItem(Me, GCommit)
    End Function

    ''' <summary>
    ''' Runs on the shared connection GGlobal.MDB. Use the overload below to target another
    ''' connection.
    ''' </summary>
    Public Function Update(GCommit As Boolean) As Boolean
        Update = GGlobal.MOrderItem.UpdateTicketItem(Me, GGlobal.MDB, GCommit)
    End Function

    Public Function Update(mdb As GBasic.GMDB, GCommit As Boolean) As Boolean
        Update = GGlobal.MOrderItem.UpdateTicketItem(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Fills the ByRef collection. The return value is the manager call's success flag.
    ''' </summary>
    Public Function GetAllAttributes(mdb As GBasic.GMDB, ByRef attributes As GBasic.GGenericCollection(Of GTicketItemAttribute)) As Boolean
        GetAllAttributes = GGlobal.MAttribute.GetAllTicketItemAttributes(Me, mdb, attributes)
    End Function

    Public Function GetAllAttributes(ByRef attributes As GBasic.GGenericCollection(Of GTicketItemAttribute)) As Boolean
        GetAllAttributes = GGlobal.MAttribute.GetAllTicketItemAttributes(Me, GGlobal.MDB, attributes)
    End Function

End Class
