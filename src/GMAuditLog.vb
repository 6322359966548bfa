''' <summary>
''' Writes audit log rows to the AuditLog table and supplies the column list and row reader for code
''' that queries it. AddNew limits State, stamps InsertDate with the current time, and inserts
''' inside its own transaction when GCommit is True. GetFieldList and InitWithResult use the same
''' eight columns as the insert, so the three must change together.
''' </summary>
Public Class GMAuditLog
   Public Function AddNew(ByVal AuditLog As GAuditLog, _
                  ByVal mdb As GBasic.GMDB, _
                  ByVal GCommit As Boolean) As Boolean
      Dim SQLString As String
      
      AddNew = True
      
      TruncateFields(AuditLog)
      
      ' InsertDate is set from the local clock before any transaction starts, so the object passed
      ' in keeps this stamp even if the insert fails.
      AuditLog.InsertDate.Value = Now()

      If GCommit Then AddNew = mdb.BeginTransaction
      If AddNew Then
         'Table - AuditLog -------------------------------
         SQLString = "INSERT INTO AuditLog"
         SQLString = SQLString & "(Partner_CompanyCode,Partner_Code" & _
                                 ",Contract_CompanyCode,Contract_Code" & _
                                 ",LogType" & _
         ",Service,State,InsertDate)"
         SQLString = SQLString & "VALUES (" & AuditLog.Partner_CompanyCode.VBtoSQL
         SQLString = SQLString & "," & AuditLog.Partner_Code.VBtoSQL
         SQLString = SQLString & "," & AuditLog.Contract_CompanyCode.VBtoSQL
         SQLString = SQLString & "," & AuditLog.Contract_Code.VBtoSQL
         ' LogType and Service are concatenated unquoted, while the string fields go through
         ' VBtoSQL.
         SQLString = SQLString & "," & AuditLog.LogType
         SQLString = SQLString & "," & AuditLog.Service
         SQLString = SQLString & "," & AuditLog.State.VBtoSQL
         ' The date literal's format depends on mdb.BaseType, the driver type of the connection.
         SQLString = SQLString & "," & AuditLog.InsertDate.LongDateTimeVBtoSQL(mdb.BaseType)
         SQLString = SQLString & ")"
         AddNew = mdb.ExecuteQuery(SQLString)
      End If

      If GCommit Then mdb.EndTransaction(AddNew)
      
   End Function
   
   Friend Function GetFieldList() As String
      ' Lists the same eight columns, in the same order, as the INSERT in AddNew.
      GetFieldList = "Partner_CompanyCode,Partner_Code" & _
                    ",Contract_CompanyCode,Contract_Code" & _
                     ",LogType" & _
                     ",Service,State,InsertDate"
   End Function

   Friend Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, _
                             ByRef AuditLog As GAuditLog)
      With AuditLog
         .Partner_CompanyCode.SQLToVB(result.rdoColumns("Partner_CompanyCode").Value)
         .Partner_Code.SQLToVB(result.rdoColumns("Partner_Code").Value)
         .Contract_CompanyCode.SQLToVB(result.rdoColumns("Contract_CompanyCode").Value)
         .Contract_Code.SQLToVB(result.rdoColumns("Contract_Code").Value)
         ' LogType and Service are assigned directly, while the other columns go through SQLToVB.
         .LogType = result.rdoColumns("LogType").Value
         .Service = result.rdoColumns("Service").Value
         .State.SQLToVB(result.rdoColumns("State").Value)
         .InsertDate.SQLToVB(result.rdoColumns("InsertDate").Value)

      End With
   End Sub
   
   Private Sub TruncateFields(ByVal obj As GAuditLog)
      With obj
         ' State is limited to 4096 characters before the INSERT.
         GGlobal.TruncateString(.State.Value, 4096)
      End With
   End Sub
   
   
   
End Class
