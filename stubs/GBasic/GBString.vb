' Stand-in for GBasic.GBString, the maker's mutable string wrapper with its SQL literal helpers.
' An empty value is SQL NULL; text literals are quoted with doubled quotes.
Namespace GBasic
    Public Class GBString
        Public Property Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(value As String)
            Me.Value = If(value, "")
        End Sub

        Public Function VBtoSQL() As String
            Return VBtoSQL(Value)
        End Function

        Public Function VBtoSQLEgal() As String
            Return VBtoSQLEgal(Value)
        End Function

        Public Function VBtoSQLDiff() As String
            If String.IsNullOrEmpty(Value) Then Return " IS NOT NULL"
            Return "<>" & VBtoSQL(Value)
        End Function

        Public Shared Function VBtoSQL(value As String) As String
            If String.IsNullOrEmpty(value) Then Return "NULL"
            Return "'" & value.Replace("'", "''") & "'"
        End Function

        Public Shared Function VBtoSQLEgal(value As String) As String
            If String.IsNullOrEmpty(value) Then Return " IS NULL"
            Return "=" & VBtoSQL(value)
        End Function

        Public Sub SQLToVB(value As Object)
            Me.Value = ConvertFromSQL(value)
        End Sub

        Public Shared Function ConvertFromSQL(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            If TypeOf value Is Date Then Return GBDate.ToSQLText(CDate(value))
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Turns a user's search text into a LIKE pattern: * and ? are the user's wildcards, and
        ''' the pattern's own special characters are escaped with \ (see GGBasic.CreateSQLLimitation).
        ''' </summary>
        Public Function TranslateLikeCriteria(addTrailingWildcard As Boolean) As String
            Dim pattern As New Text.StringBuilder
            For Each c As Char In Value
                Select Case c
                    Case "*"c : pattern.Append("%")
                    Case "?"c : pattern.Append("_")
                    Case "%"c, "_"c, "\"c : pattern.Append("\"c).Append(c)
                    Case Else : pattern.Append(c)
                End Select
            Next
            If addTrailingWildcard Then pattern.Append("%")
            Return pattern.ToString()
        End Function
    End Class
End Namespace
