''' <summary>
''' Declares the shared enumerations used by the ticketing and publishing data classes, such as
''' attribute value types, contractor service calls, order and operation kinds, log levels and
''' publish states. The enums carry explicit numeric values, so other code may store or compare the
''' numbers rather than the member names. Renumbering a member would change the meaning of any
''' values already stored.
''' </summary>
Public Module GDeclaration
    Public Enum EAttributeType
        EString = 0
        EDecimal = 1
        EInt = 2
        EBoolean = 3
        EDateTime = 4
        EDate = 5
        EULong = 6
        ELong = 7
        EBinary = 8
        EImage = 9
    End Enum
    Public Enum EContractorService As Integer
        ''' <summary>
        ''' ESystem sits at -1, outside the 0 to 13 range of the service calls, so it cannot clash
        ''' with any of them.
        ''' </summary>
        ESystem = -1
        ECancelItems = 0
        ECheckOrderConsumptionStatus = 1
        ECheckOnlineStatus = 2
        EBlockIdentifications = 3
        EGetProductCatalog = 4
        EBookOrders = 5
        ECancelTicketItems = 6
        EGetVersion = 7
        EUnblockIdentifications = 8
        EUnblockPermissions = 9
        EGetPermission = 10
        EGetPermissions = 11
        EBlockPermissions = 12
        EGetContractorData = 13
    End Enum
    Public Enum EControlType As Integer
        EDTACTNone = 0
        EDTACT370 = 1
        EDTCTHSH2 = 2
    End Enum
    Public Enum EDeliveryMode
        Undefined = 0
        Mail = 1
        Pickup = 2
    End Enum
    Public Enum EDomain As Integer
        ''' <summary>
        ''' Only the first member has an explicit value and the rest count up from it, giving
        ''' EPublishWarning 2, ELogType 3, EMPublishedTicket 4 and EPartnerType 5.
        ''' </summary>
        ELastPublishState = 1
        EPublishWarning
        ELogType
        EMPublishedTicket
        EPartnerType
    End Enum
    Public Enum EGender
        ENone = 0
        EMale = 1
        EFemale = 2
    End Enum
    Public Enum EIdentificationType
        ENone = 0
        EDataCarrierDescriptor = 1
        EBarcodeIdentification = 2
        EGenericIdentification = 3
        EQRCodeIdentification = 4
    End Enum
    Public Enum EIntegrationStatus As Integer
        ENone = 0
        ESale = 1
        EOrder = 2
    End Enum
    Public Enum ELastPublishState As Integer
        ENone = 0
        EEmpty = 1
        EOK = 2
        EError = 3
    End Enum
    Public Enum ELogType As Integer
        EInfo = 0
        EWarning = 1
        EError = 2
        EVerbose = 3
    End Enum
    Public Enum EOperationType
        ESale = 1
        ECancel = 2
    End Enum
    Public Enum EOrderType As Integer
        EProductOrder = 0
        ETicketReservation = 1
        ETicketProduction = 2
    End Enum
    Public Enum EPartnerType As Integer
        ' Internet based enterprise
        EInternet = 0
        ' Local-based enterprise
        ELocal = 1
    End Enum
    Public Enum EPublishType
        EDTA = 0
        EOPOS = 1
        EOPOSNoPrintMask = 2
    End Enum
    ''' <summary>
    ''' The values after ENone are distinct powers of two, so several warnings can be combined with
    ''' Or and tested back with And. For example, EUnlocalizedLabel Or ELinkedMoreInfoNeeded gives
    ''' 5.
    ''' </summary>
    Enum EPublishWarning
        ENone = 0
        EUnlocalizedLabel = 1
        ENonEncodableTicket = 2
        ELinkedMoreInfoNeeded = 4
        ETextFieldNotManaged = 8
    End Enum
End Module

Namespace FENDEVOPersist
Public Enum BarcodeSymbologyEnum
    Interleaved_2Of5 = 0
    QR_Code = 1
End Enum
Public Enum PersistenceDepthEnum
    FullObjectTree = 0
    ShallowObject = 1
End Enum
End Namespace
