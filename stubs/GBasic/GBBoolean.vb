' Stand-in for GBasic.GBBoolean, the maker's mutable Boolean wrapper. Booleans are stored as 1 and 0
' (BIT) on every driver this stand-in serves.
Namespace GBasic
    Public Class GBBoolean
        Public Property Value As Boolean

        Public Sub New()
        End Sub

        Public Sub New(value As Boolean)
            Me.Value = value
        End Sub

        Public Function VBtoSQL(baseType As GDeclaration.EDBDriverType) As String
            Return If(Value, "1", "0")
        End Function

        Public Sub SQLToVB(value As Object)
            Me.Value = ConvertFromSQL(value)
        End Sub

        Public Sub SQLToVB(value As Object, baseType As GDeclaration.EDBDriverType)
            Me.Value = ConvertFromSQL(value)
        End Sub

        Public Shared Function ConvertFromSQL(value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            If TypeOf value Is String Then
                Dim b As Boolean
                If Boolean.TryParse(CStr(value), b) Then Return b
            End If
            Return Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture) <> 0
        End Function
    End Class
End Namespace
