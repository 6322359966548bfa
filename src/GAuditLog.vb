Imports GBasic

''' <summary>
''' One audit entry for a contractor: the partner and contract codes, the log type, the service and
''' a serialized snapshot of the contractor state. Saved through GGlobal.MAuditLog.
''' </summary>
Public Class GAuditLog
    ''' <summary>
    ''' Partner Company Code
    ''' </summary>
    Private mvarPartner_CompanyCode As New GBString

    ''' <summary>
    ''' Partner Code
    ''' </summary>
    Private mvarPartner_Code As New GBString

    ''' <summary>
    ''' Contract Company Code
    ''' </summary>
    Private mvarContract_CompanyCode As New GBString

    ''' <summary>
    ''' Contract Code
    ''' </summary>
    Private mvarContract_Code As New GBString

    ''' <summary>
    ''' type of the contractor's log
    ''' </summary>
    Private mvarLogType As GDeclaration.ELogType

    ''' <summary>
    ''' contractor's service
    ''' </summary>
    Private mvarService As GDeclaration.EContractorService

    ''' <summary>
    ''' object containing the serialized state of the contractor
    ''' </summary>
    Private mvarState As New GBString

    ''' <summary>
    ''' insert date of the log
    ''' </summary>
    Private mvarInsertDate As New GBasic.GBDate

    ''' <summary>
    ''' Partner Company Code
    ''' </summary>
    Public Property Partner_CompanyCode As GBasic.GBString
        Get
            Return mvarPartner_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPartner_CompanyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Partner Code
    ''' </summary>
    Public Property Partner_Code As GBasic.GBString
        Get
            Return mvarPartner_Code
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarPartner_Code = value
        End Set
    End Property

    ''' <summary>
    ''' Contract Company Code
    ''' </summary>
    Public Property Contract_CompanyCode As GBasic.GBString
        Get
            Return mvarContract_CompanyCode
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContract_CompanyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Contract Code
    ''' </summary>
    Public Property Contract_Code As GBasic.GBString
        Get
            Return mvarContract_Code
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarContract_Code = value
        End Set
    End Property

    ''' <summary>
    ''' type of the contractor's log
    ''' </summary>
    Public Property LogType As GDeclaration.ELogType
        Get
            Return mvarLogType
        End Get
        Set(ByVal value As GDeclaration.ELogType)
            mvarLogType = value
        End Set
    End Property

    ''' <summary>
    ''' contractor's service
    ''' </summary>
    Public Property Service As GDeclaration.EContractorService
        Get
            Return mvarService
        End Get
        Set(ByVal value As GDeclaration.EContractorService)
            mvarService = value
        End Set
    End Property

    ''' <summary>
    ''' object containing the serialized state of the contractor
    ''' </summary>
    Public Property State As GBasic.GBString
        Get
            ' Kept as a plain string. This class neither serializes nor parses it.
            Return mvarState
        End Get
        Set(ByVal value As GBasic.GBString)
            mvarState = value
        End Set
    End Property

    ''' <summary>
    ''' insert date of the log
    ''' </summary>
    Public Property InsertDate As GBasic.GBDate
        Get
            ' Starts as a new GBDate, and this class never sets it.
            Return mvarInsertDate
        End Get
        Set(ByVal value As GBasic.GBDate)
            mvarInsertDate = value
        End Set
    End Property

    ''' <summary>
    ''' Requires a connection, since there is no overload on GGlobal.MDB. GCommit is passed to the
    ''' manager unchanged.
    ''' </summary>
    Public Function AddNew(mdb As GBasic.GMDB, GCommit As Boolean) As Boolean
        AddNew = GGlobal.MAuditLog.AddNew(Me, mdb, GCommit)
    End Function
End Class
