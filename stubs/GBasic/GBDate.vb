' Stand-in for GBasic.GBDate, the maker's mutable date wrapper. The null date is a sentinel date
' (1900-01-01), not SQL NULL; every SQL literal has one sortable text form.
Namespace GBasic
    Public Class GBDate
        Friend Shared ReadOnly NullDate As New Date(1900, 1, 1)
        Private Const SQLFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        Public Property Value As Date = NullDate

        Public Sub New()
        End Sub

        Public Sub New(value As Date)
            Me.Value = value
        End Sub

        Public Sub SetDateNull()
            Value = NullDate
        End Sub

        Public Sub SetDateTimeNull()
            Value = NullDate
        End Sub

        Public Function DateIsNull() As Boolean
            Return Value = NullDate
        End Function

        Public Function IsInfTo(other As GBDate) As Boolean
            Return Value < other.Value
        End Function

        Public Sub SQLToVB(value As Object)
            Me.Value = ConvertDateFromSQL(value)
        End Sub

        Public Shared Function ConvertDateFromSQL(value As Object) As Date
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return NullDate
            If TypeOf value Is Date Then Return CDate(value)
            Return ParseSQLText(CStr(value))
        End Function

        Public Function DateVBtoSQL(baseType As GDeclaration.EDBDriverType) As String
            Return Literal(Value.Date)
        End Function

        Public Function DateTimeVBtoSQL(baseType As GDeclaration.EDBDriverType) As String
            Return Literal(Value.AddTicks(-(Value.Ticks Mod TimeSpan.TicksPerSecond)))
        End Function

        Public Function LongDateTimeVBtoSQL(baseType As GDeclaration.EDBDriverType) As String
            Return Literal(Value)
        End Function

        Public Function TimeVBtoSQL(baseType As GDeclaration.EDBDriverType) As String
            Return Literal(NullDate.Add(Value.TimeOfDay))
        End Function

        Private Shared Function Literal(d As Date) As String
            Return "'" & ToSQLText(d) & "'"
        End Function

        Friend Shared Function ToSQLText(d As Date) As String
            Return d.ToString(SQLFormat, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ParseSQLText(text As String) As Date
            Return Date.Parse(text, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
