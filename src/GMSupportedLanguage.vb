' Reads and writes a company's SupportedLanguage rows. GetLanguages builds a SELECT from
' GetFieldList and turns each row into a GSupportedLanguage through InitWithResult. AddNew and
' DeleteAllFromCompany each issue a single INSERT or DELETE statement.
Imports GBasic
Imports GData.GDeclaration

Friend Class GMSupportedLanguage

	Public Function GetLanguages(ByVal mdb As GMDB, ByVal CompanyCode As GBString) As List(Of GSupportedLanguage)
		Dim wrs As GMDBResultSet = Nothing
		Dim SQL As String
		Dim SupportedLanguages As New List(Of GSupportedLanguage)
		Dim wsupportedlanguage As GSupportedLanguage

		SQL = "SELECT " & GetFieldList()
		SQL = SQL & " FROM SupportedLanguage"
		' VBtoSQLEgal is appended straight after the column name, so its result supplies both the
		' comparison and the literal.
		SQL = SQL & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
		If mdb.ExecuteQueryWithResultNoNbr(SQL, wrs) Then
			Do While Not wrs.EOF
				wsupportedlanguage = New GSupportedLanguage
				InitWithResult(wrs, wsupportedlanguage)
				SupportedLanguages.Add(wsupportedlanguage)
				wrs.MoveNext()
			Loop
		End If
		' This runs whether or not the query succeeded; a failed query or a company with no rows
		' returns an empty list, not Nothing.
		If wrs IsNot Nothing Then wrs.Close()
		CollectGarbage()
		Return SupportedLanguages
	End Function

	Public Function AddNew(ByVal SupportedLanguage As GSupportedLanguage, ByVal GCommit As Boolean) As Boolean
		Dim ok As Boolean = True
		Dim SQL As String

		' With GCommit the method opens its own transaction and hands the outcome to
		' EndTransaction; without it, the caller is responsible for any transaction.
		If GCommit Then ok = MDB.BeginTransaction()

		If ok Then
			' This writes through the shared MDB, not a passed connection.
			SQL = "INSERT INTO SupportedLanguage(CompanyCode,LanguageCode)"
			SQL = SQL & "VALUES (" & SupportedLanguage.CompanyCode.VBtoSQL
			SQL = SQL & "," & SupportedLanguage.LanguageCode
			SQL = SQL & ")"
			ok = MDB.ExecuteQuery(SQL)
		End If

		If GCommit Then MDB.EndTransaction(ok)
		Return ok
	End Function

	Public Function DeleteAllFromCompany(ByVal CompanyCode As GBString, ByVal GCommit As Boolean) As Boolean
		Dim ok As Boolean = True
		Dim SQL As String

		If GCommit Then ok = MDB.BeginTransaction()
		If ok Then
			SQL = "DELETE FROM SupportedLanguage WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
			ok = MDB.ExecuteQuery(SQL)
		End If

		If GCommit Then MDB.EndTransaction(ok)
		Return ok
	End Function

	Private Function GetFieldList() As String
		Return "CompanyCode,LanguageCode"
	End Function

	Private Sub InitWithResult(ByVal result As GMDBResultSet, ByRef SupportedLanguage As GSupportedLanguage)
		SupportedLanguage.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
		' The stored number is cast straight to EListLanguage, with no check that it matches a
		' defined member.
		SupportedLanguage.LanguageCode = CType(result.rdoColumns("LanguageCode").Value, EListLanguage)
	End Sub

End Class
