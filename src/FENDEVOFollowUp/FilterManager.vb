Option Explicit On

Imports GBasic

Namespace FENDEVOFollowUp
Module FilterManager

	''' <summary>
	''' Retourne true si l'id de l'objet est renseigné (code + societe code)
	''' </summary>
	''' <param name="key">La clé l'objet</param>
	Friend Function IsKeySpecified(ByVal key As GBasic.GCodeAndCompany) As Boolean
		' Both code and company code must be non-empty; a Nothing key counts as unspecified.
		If key IsNot Nothing AndAlso _
			Not String.IsNullOrEmpty(key.Code) AndAlso _
			Not String.IsNullOrEmpty(key.CompanyCode) Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Retourne true si l'operateur de comparaison est valide (identique au liste des operateurs BC)
	''' </summary>
	''' <param name="comparator">L'opérateur de comparaison</param>
	Friend Function IsComparatorValid(ByVal comparator As String) As Boolean
		' Only these six operators are accepted; any other text, including Nothing, is rejected.
		Select Case comparator
			Case "=", "<>", ">", "<", "<=", ">="
				Return True
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Fourni un fitre de date en tenant compte de la granularité du champs stocké (à la journée)
	''' </summary>
	''' <param name="DateComparator">La comparaison demandée (&lt;,&gt;,&lt;=,&gt;=,=,&lt;&gt;)</param>
	''' <param name="DateFilter">La date demandée</param>
	''' <param name="FieldName">Le champs SQL sur lequel le filtre est posé</param>
	''' <returns>Le filtre SQL à utiliser pour le filtrage sur date</returns>
	Friend Function GetDateFilter(ByVal DateComparator As String, ByVal DateFilter As Date, ByVal FieldName As String) As String
		' Each filter starts with " AND" so it can be appended to an existing WHERE clause.
		Dim Filter As String = ""
		Select Case DateComparator
			' Equality becomes a range from the requested date up to, but not including, the following day.
			Case "="
				Filter &= String.Format(" AND {0}>={1}", FieldName, (New GBDate(DateFilter)).DateVBtoSQL(GGDta.BaseType))
				Filter &= String.Format(" AND {0}<{1}", FieldName, (New GBDate(DateFilter.AddDays(1))).DateVBtoSQL(GGDta.BaseType))
			Case "<="
				' Compared with the following day so that the whole requested day still matches.
				Filter &= String.Format(" AND {0}<{1}", FieldName, (New GBDate(DateFilter.AddDays(1))).DateVBtoSQL(GGDta.BaseType))
			Case "<>"
				' Parentheses keep the OR inside the surrounding AND chain.
				Filter &= String.Format(" AND ({0}<{1}", FieldName, (New GBDate(DateFilter)).DateVBtoSQL(GGDta.BaseType))
				Filter &= String.Format(" OR {0}>={1}", FieldName, (New GBDate(DateFilter.AddDays(1))).DateVBtoSQL(GGDta.BaseType))
				Filter &= ")"
			Case Else
				' Other comparators, such as ">" or ">=", are written into the SQL text as given.
				Filter &= String.Format(" AND {0}{1}", FieldName, DateComparator & (New GBDate(DateFilter)).DateVBtoSQL(GGDta.BaseType))
		End Select
		Return Filter
	End Function

	''' <summary>
	''' Ajoute à la liste le code de l'objet objet trouvé dans le resulset de la requête
	''' </summary>
	''' <param name="result">Le resulset</param>
	''' <param name="list">La liste des codes objet</param>
	Friend Sub AddKey(ByVal result As GBasic.GMDBResultSet, ByVal list As Dictionary(Of String, String))
		' The dictionary serves as a key set, with the same string as key and value; duplicates
		' are skipped.
		Dim Key As String = GBString.ConvertFromSQL(result.rdoColumns("ListKey").Value)

		If Not list.ContainsKey(Key) Then
			list.Add(Key, Key)
		End If
	End Sub

	Friend Function GetIntersect(ByVal list1 As Dictionary(Of String, String), ByVal list2 As Dictionary(Of String, String)) As Dictionary(Of String, String)
		Dim ReturnList As New Dictionary(Of String, String)
		For Each Key As String In list1.Keys
			If list2.ContainsKey(Key) Then
				ReturnList.Add(Key, Key)
			End If
		Next Key
		Return ReturnList
	End Function

	Friend Function GetUnion(ByVal list1 As Dictionary(Of String, String), ByVal list2 As Dictionary(Of String, String)) As Dictionary(Of String, String)
		Dim ReturnList As New Dictionary(Of String, String)
		' Example: {A,B} and {B,C} give {A,B,C}.
		For Each Key As String In list1.Keys
			ReturnList.Add(Key, Key)
		Next Key
		For Each Key As String In list2.Keys
			If Not list1.ContainsKey(Key) Then
				ReturnList.Add(Key, Key)
			End If
		Next Key

		Return ReturnList
	End Function

	''' <summary>
	''' Keeps the keys of list1 that are absent from list2, so {A,B} minus {B,C} gives {A}.
	''' </summary>
	Friend Function GetMinus(ByVal list1 As Dictionary(Of String, String), ByVal list2 As Dictionary(Of String, String)) As Dictionary(Of String, String)
		Dim ReturnList As New Dictionary(Of String, String)
		For Each Key As String In list1.Keys
			If Not list2.ContainsKey(Key) Then
				ReturnList.Add(Key, Key)
			End If
		Next Key
		Return ReturnList
	End Function

End Module
End Namespace
