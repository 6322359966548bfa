' Stand-in for GBasic's collection and key helpers: GGenericCollection(Of T) (a typed collection
' shaped like VB6's Collection: 1-based, optional unique keys), GCodeAndCompany, GItem, GItemList,
' and the module function CollectGarbage.
Namespace GBasic
    Public Class GGenericCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)
        Private ReadOnly _keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Sub Add(item As T)
            _items.Add(item)
        End Sub

        ''' <summary>A key, when given, must be unique in the collection, as in VB's Collection.</summary>
        Public Sub Add(item As T, key As String, before As Object, after As Object)
            ' before and after are ignored here, so the item always goes last, whereas VB's
            ' Collection.Add puts it before or after the item they name.
            If key IsNot Nothing AndAlso Not _keys.Add(key) Then
                Throw New ArgumentException("This key is already associated with an element of this collection: " & key)
            End If
            _items.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' This takes only a 1-based position, whereas VB's Collection.Item also takes a key; this
        ''' stub keeps keys only to reject duplicates.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return _items(index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class GCodeAndCompany
        Public Property Code As String
        Public Property CompanyCode As String

        Public Sub New()
        End Sub

        Public Sub New(code As String, companyCode As String)
            Me.Code = code
            Me.CompanyCode = companyCode
        End Sub
    End Class

    Public Class GItem
        Public Property Code As String
        Public Property Label As String
        Public Property Suffix As String
    End Class

    ''' <summary>A pick list. When sorted, it is enumerated by code, then company code (Suffix).</summary>
    Public Class GItemList
        Implements IEnumerable(Of GItem)

        Private ReadOnly _items As New List(Of GItem)
        Private ReadOnly _sorted As Boolean

        Public Sub New(displayCompanyCode As Boolean, sortedByCodeAndCompanyCode As Boolean)
            _sorted = sortedByCodeAndCompanyCode
        End Sub

        Public Sub Add(item As GItem)
            _items.Add(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of GItem) Implements IEnumerable(Of GItem).GetEnumerator
            If Not _sorted Then Return _items.GetEnumerator()
            Return _items.OrderBy(Function(i) i.Code, StringComparer.Ordinal).ThenBy(Function(i) i.Suffix, StringComparer.Ordinal).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Module GBFunctions
        Public Sub CollectGarbage()
            GC.Collect()
        End Sub
    End Module
End Namespace
