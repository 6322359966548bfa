Imports GBasic

Namespace FENDEVOPersist
''' <summary>
''' Identifies the partner contract a client may use; the four codes are fixed at construction,
''' while the insert date and publish type stay settable.
''' </summary>
Public Class CatalogDefinition
    Private _PartnerCompanyCode As String
    Private _PartnerCode As String
    Private _ContractCompanyCode As String
    Private _ContractCode As String
    Private _CatalogInsertDate As Date
    Private _PublishType As GDeclaration.EPublishType

    Public ReadOnly Property PartnerCompanyCode As String
        Get
            Return _PartnerCompanyCode
        End Get
    End Property

    Public ReadOnly Property PartnerCode As String
        Get
            Return _PartnerCode
        End Get
    End Property

    Public ReadOnly Property ContractCompanyCode As String
        Get
            Return _ContractCompanyCode
        End Get
    End Property

    Public ReadOnly Property ContractCode As String
        Get
            Return _ContractCode
        End Get
    End Property

    Public Property CatalogInsertDate As Date
        Get
            Return _CatalogInsertDate
        End Get
        Set(value As Date)
            _CatalogInsertDate = value
        End Set
    End Property

    Public Property PublishType As GDeclaration.EPublishType
        Get
            Return _PublishType
        End Get
        Set(value As GDeclaration.EPublishType)
            _PublishType = value
        End Set
    End Property

    ''' <summary>
    ''' Reads one row of the query in Find by column name, so these names must match its SELECT
    ''' list, including the CatalogInsertDate alias for TC.InsertDate.
    ''' </summary>
    Private Sub New(result As GBasic.GMDBResultSet)
        _PartnerCompanyCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("Partner_CompanyCode").Value)
        _PartnerCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("Partner_Code").Value)
        _ContractCompanyCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("Contract_CompanyCode").Value)
        _ContractCode = GBasic.GBString.ConvertFromSQL(result.rdoColumns("Contract_Code").Value)
        Me.CatalogInsertDate = GBasic.GBDate.ConvertDateFromSQL(result.rdoColumns("CatalogInsertDate").Value)
        ' PublishType takes the raw column value with no GBasic conversion helper, unlike the
        ' other columns.
        Me.PublishType = result.rdoColumns("PublishType").Value
    End Sub

    ''' <summary>
    ''' Same lookup run on the shared GGlobal.MDB connection.
    ''' </summary>
    Public Overloads Shared Function Find(clientId As String, login As String, password As String) As CatalogDefinition
        Return Find(clientId, login, password, GGlobal.MDB)
    End Function

    ''' <summary>
    ''' Joins PartnerContract to TicketCatalogue on the four codes and filters by client id, login
    ''' and password. The result is a definition only when exactly one row matches. A failed query,
    ''' no row, or a second row all give Nothing.
    ''' </summary>
    Public Overloads Shared Function Find(clientId As String, login As String, password As String, mdb As GMDB) As CatalogDefinition
        Dim result As GBasic.GMDBResultSet = Nothing
        ' Error context is set before the query runs, so a database failure is reported against
        ' this class and method. Info carries the client id and login but not the password.
        GGlobal.Error.Class = "CatalogDefinition"
        GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
        GGlobal.Error.Info = String.Format("{0} {1}", clientId, login)
        Dim sqlQuery As String
        sqlQuery = "SELECT PC.Partner_CompanyCode, PC.Partner_Code, PC.Contract_CompanyCode, PC.Contract_Code, PC.PublishType, TC.InsertDate as CatalogInsertDate"
        sqlQuery &= " FROM PartnerContract PC, TicketCatalogue TC"
        sqlQuery &= " WHERE TC.Partner_CompanyCode = PC.Partner_CompanyCode"
        sqlQuery &= " AND TC.Partner_Code = PC.Partner_Code"
        sqlQuery &= " AND TC.Contract_CompanyCode = PC.Contract_CompanyCode"
        sqlQuery &= " AND TC.Contract_Code = PC.Contract_Code"
        ' No "=" is written after the column name, so the helper's output must supply the
        ' comparison as well as the value.
        sqlQuery &= " AND ClientID" & GBasic.GBString.VBtoSQLEgal(clientId)
        sqlQuery &= " AND Login" & GBasic.GBString.VBtoSQLEgal(login)
        sqlQuery &= " AND Password" & GBasic.GBString.VBtoSQLEgal(password)

        Try
            If Not mdb.ExecuteQueryWithResultNoNbr(sqlQuery, result) OrElse result.EOF Then
                Return Nothing
            End If

            Dim catalogDefinition = New CatalogDefinition(result)
            ' Reading past the first row catches an ambiguous login. Two matching contracts return
            ' Nothing instead of one of them being picked.
            result.MoveNext()
            If Not result.EOF Then
                Return Nothing
            End If
            Return catalogDefinition
        Finally
            ' Finally closes the result set on every exit, including the early Returns; ?. covers
            ' a query that left result as Nothing.
            result?.Close()
        End Try
    End Function

End Class
End Namespace
