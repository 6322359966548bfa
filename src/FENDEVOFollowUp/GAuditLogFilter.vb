' Builds and runs a query on the AuditLog table from a set of optional filter fields and returns
' the matching entries newest first. Every criterion is appended to a WHERE clause seeded with
' 1=1, so each optional clause can start with AND. A clause is left out when its Specified flag is
' off, State is empty, the date comparator fails FilterManager.IsComparatorValid, or a key fails
' FilterManager.IsKeySpecified. The row cap is applied while reading the results, not in the SQL.
Namespace FENDEVOFollowUp
Public Class GAuditLogFilter
    ''' <summary>
    ''' Limits the result only when MaxCountSpecified is set and the value is above zero.
    ''' </summary>
    Public MaxCount As Integer
    Public MaxCountSpecified As Boolean
    Public PartnerKey As GBasic.GCodeAndCompany
    Public ContractCode As GBasic.GCodeAndCompany
    Public Type As GDeclaration.ELogType
    Public TypeSpecified As Boolean = False
    Public Service As GDeclaration.EContractorService
    Public ServiceSpecified As Boolean
    Public State As String
    Public InsertDate As Date
    Public InsertDateSpecified As Boolean
    Public InsertDateComparator As String


    Public Shared Function GetAllAuditLogs(ByVal filter As GAuditLogFilter, ByVal mdb As GBasic.GMDB) As List(Of FendeVo.GAuditLog)
        Dim result As New List(Of FendeVo.GAuditLog)

        Dim sql As String
        Dim rs As GBasic.GMDBResultSet = Nothing

        sql = "SELECT " & GGlobal.MAuditLog.GetFieldList()
        sql = sql & " FROM AuditLog"
        sql = sql & " WHERE 1=1"
        If filter.TypeSpecified Then
            sql = sql & " AND LogType=" & filter.Type
        End If

        If filter.ServiceSpecified Then
            sql = sql & " AND Service=" & filter.Service
        End If

        If Not String.IsNullOrEmpty(filter.State) Then
            ' State goes through TranslateLikeCriteria before CreateSQLLimitation turns it into a
            ' condition on the State column.
            sql = sql & " AND " & GGlobal.GBasicGBGlobal_definst.GB.CreateSQLLimitation(True, "State", New GBasic.GBString(filter.State).TranslateLikeCriteria(False), False)
        End If

        If filter.InsertDateSpecified AndAlso FilterManager.IsComparatorValid(filter.InsertDateComparator) Then
            sql = sql & FilterManager.GetDateFilter(filter.InsertDateComparator, filter.InsertDate, "InsertDate")
        End If


        If FilterManager.IsKeySpecified(filter.PartnerKey) Then
            ' VBtoSQLEgal is appended straight after the column name, so it supplies the
            ' comparison as well as the value.
            sql = sql & " AND Partner_CompanyCode" & New GBasic.GBString(filter.PartnerKey.CompanyCode).VBtoSQLEgal
            sql = sql & " AND Partner_Code" & New GBasic.GBString(filter.PartnerKey.Code).VBtoSQLEgal
        End If


        If FilterManager.IsKeySpecified(filter.ContractCode) Then
            sql = sql & " AND Contract_CompanyCode" & New GBasic.GBString(filter.ContractCode.CompanyCode).VBtoSQLEgal
            sql = sql & " AND Contract_Code" & New GBasic.GBString(filter.ContractCode.Code).VBtoSQLEgal
        End If

        sql = sql & " ORDER BY InsertDate DESC"

        If mdb.ExecuteQueryWithResultNoNbr(sql, rs) Then
            Do While Not rs.EOF
                ' Rows arrive newest first, so with MaxCount 3 the loop exits on the fourth row
                ' and keeps the three newest entries; MaxCount 0 or a cleared flag reads every
                ' row.
                If filter.MaxCountSpecified And filter.MaxCount > 0 AndAlso result.Count >= filter.MaxCount Then
                    Exit Do
                End If

                Dim auditLog As New GAuditLog()
                GGlobal.MAuditLog.InitWithResult(rs, auditLog)
                result.Add(auditLog)

                rs.MoveNext()
            Loop
        End If
        ' Reached on both the success and failure paths; the Nothing check covers a result set
        ' that was never assigned.
        If Not rs Is Nothing Then rs.Close()

        Return result
    End Function
End Class
End Namespace
