' Stand-in for GBasic.GBDouble, the maker's mutable number wrapper.
Namespace GBasic
    Public Class GBDouble
        Public Property Value As Double

        Public Function VBtoSQL() As String
            Return Value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub SQLToVB(value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                Me.Value = 0
            Else
                Me.Value = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
            End If
        End Sub
    End Class
End Namespace
