''' <summary>
''' Describes a company's contract, with a label and a cash desk model reference, and forwards add,
''' update, delete and find to the contract store. DeleteCascade removes dependent data in a fixed
''' order: published tickets, ticket catalogue entries, then partner contract rows through Delete
''' and DeleteLock. Only after those does it delete the contract row itself. GCollectionGContract is
''' a generic collection of contracts.
''' </summary>
Public Class GContract

    Private mvarCompanyCode As New GBasic.GBString
    Private mvarCode As New GBasic.GBString
    Private mvarLabel As New GBasic.GBString
    Private mvarCashDeskModelCompanyCode As New GBasic.GBString
    Private mvarCashDeskModelCode As New GBasic.GBString

    Public Property CompanyCode() As GBasic.GBString
        Get
            Return mvarCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCompanyCode = Value
        End Set
    End Property

    Public Property Code() As GBasic.GBString
        Get
            Return mvarCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCode = Value
        End Set
    End Property

    Public Property Label() As GBasic.GBString
        Get
            Return mvarLabel
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarLabel = Value
        End Set
    End Property

    Public Property CashDeskModelCompanyCode() As GBasic.GBString
        Get
            Return mvarCashDeskModelCompanyCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCashDeskModelCompanyCode = Value
        End Set
    End Property

    Public Property CashDeskModelCode() As GBasic.GBString
        Get
            Return mvarCashDeskModelCode
        End Get
        Set(ByVal Value As GBasic.GBString)
            mvarCashDeskModelCode = Value
        End Set
    End Property

    Public Function AddNew(ByVal GCommit As Boolean) As Boolean
        AddNew = FendeVo.GGlobal.MContract.AddNew(Me, GCommit)
    End Function

    Public Function Delete(ByVal GCommit As Boolean) As Boolean
        Delete = FendeVo.GGlobal.MContract.Delete(Me, GCommit)
    End Function

    Public Function Update(ByVal GCommit As Boolean) As Boolean
        Update = FendeVo.GGlobal.MContract.Update(Me, GCommit)
    End Function

    Public Overloads Function Find(CompanyCode As GBasic.GBString, Code As GBasic.GBString) As Boolean
        Find = FendeVo.GGlobal.MContract.Find(CompanyCode, Code, Me)
    End Function

    Public Function DeleteAllPublishedTickets(ByVal GCommit As Boolean) As Boolean
        ' Uses this object's CompanyCode and Code, so both must already be set, for example by
        ' Find, before this is called.
        DeleteAllPublishedTickets = FendeVo.GGlobal.MPublishedTicket.DeleteAllByContract(CompanyCode, Code, GCommit)
    End Function

    ''' <summary>
    ''' Each step runs only while every earlier step succeeded. The inner calls get False, so when
    ''' GCommit is True they all run inside the single transaction opened here.
    ''' </summary>
    Public Function DeleteCascade(ByVal GCommit As Boolean) As Boolean
        DeleteCascade = True

        If (GCommit = True) Then
            ' The return value of BeginTransaction is not checked, so DeleteCascade stays True and
            ' the deletes still run.
            FendeVo.GGlobal.MDB.BeginTransaction()
        End If

        ' Delete from GPublishedTicket
        If (DeleteCascade = True) Then
            DeleteCascade = DeleteAllPublishedTickets(False)
        End If

        ' Delete from GTicketCatalogue
        If (DeleteCascade = True) Then
            DeleteCascade = FendeVo.GGlobal.MTicketCatalogue.Delete(Me, False)
        End If

        ' Delete from GPartnerContract Deleting acking
        If (DeleteCascade = True) Then
            DeleteCascade = FendeVo.GGlobal.MPartnerContract.Delete(Me, False)
        End If

        ' Delete from GPartnerContract Deleting not acking
        If (DeleteCascade = True) Then
            DeleteCascade = FendeVo.GGlobal.MPartnerContract.DeleteLock(Me, False)
        End If

        ' Delete Contract
        If (DeleteCascade = True) Then
            ' The contract row is removed last, once no dependent rows remain in the tables above.
            DeleteCascade = FendeVo.GGlobal.MContract.Delete(Me, False)
        End If

        If (GCommit = True) Then
            ' EndTransaction receives the combined result of all five steps.
            FendeVo.GGlobal.MDB.EndTransaction(DeleteCascade)
        End If

    End Function

    Public Function ExistSales() As Boolean
        ExistSales = FendeVo.GGlobal.MOrder.Exist(Me)
    End Function

    Public Function GetPartnerContracts() As GCollectionGPartnerContract
        Dim result As New GCollectionGPartnerContract
        ' If GetContracts reports failure, a fresh empty collection is returned instead of the
        ' partly filled one, so this method never returns Nothing.
        If FendeVo.GGlobal.MPartnerContract.GetContracts(Me, result) Then
            Return result
        Else
            Return New GCollectionGPartnerContract
        End If
    End Function

End Class

Public Class GCollectionGContract
    Inherits GBasic.GGenericCollection(Of GContract)

    Public Sub New()
        MyBase.New()
    End Sub

End Class
