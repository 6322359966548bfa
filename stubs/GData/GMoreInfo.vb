' Stand-in for GData.GMoreInfo, the maker's text forms of typed values ("more info" fields). The
' text is culture-independent and parses back: numbers invariant, booleans True/False, dates
' yyyy-MM-dd and date-times yyyy-MM-dd HH:mm:ss.
Imports System.Globalization

Namespace GData
    Public Class GMoreInfo
        Private Shared Function DateFormat(kind As EMoreInfoType) As String
            Return If(kind = EMoreInfoType.EDate, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss")
        End Function

        Public Shared Function GetValue(text As String, ByRef value As Boolean) As Boolean
            Return Boolean.TryParse(text, value)
        End Function

        Public Shared Function GetValue(text As String, ByRef value As Integer) As Boolean
            Return Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value)
        End Function

        Public Shared Function GetValue(text As String, ByRef value As Long) As Boolean
            Return Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value)
        End Function

        Public Shared Function GetValue(text As String, ByRef value As ULong) As Boolean
            Return ULong.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value)
        End Function

        Public Shared Function GetValue(text As String, kind As EMoreInfoType, ByRef value As Date) As Boolean
            Return Date.TryParseExact(text, DateFormat(kind), CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function

        Public Shared Function GetStringValue(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetStringValue(value As Long) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetStringValue(value As ULong) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetStringValue(value As Boolean) As String
            Return value.ToString()
        End Function

        Public Shared Function GetStringValue(value As Date, kind As EMoreInfoType) As String
            Return value.ToString(DateFormat(kind), CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
