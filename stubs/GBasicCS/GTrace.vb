' Stand-in for GBasicCS.GTrace, the maker's trace writer: lines go to System.Diagnostics.Trace.
Namespace GBasicCS
    Public Enum TraceSourceEnum
        DEVICE
    End Enum

    Public Enum TraceLevel
        WARNING
    End Enum

    Public Class GTrace
        Private ReadOnly _source As TraceSourceEnum

        Public Sub New(source As TraceSourceEnum)
            _source = source
        End Sub

        Public Sub Print(level As TraceLevel, message As String)
            Diagnostics.Trace.WriteLine(String.Format("{0} {1}: {2}", _source, level, message))
        End Sub
    End Class
End Namespace
