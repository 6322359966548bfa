' Stand-in for GBasic.GError, the maker's error context object (GB.Error).
Namespace GBasic
    Public Class GError
        Public Property [Class] As String
        Public Property Method As String
        Public Property Info As String
        Public Property Level As GDeclaration.EErrorLevel
        ''' <summary>The system's (database's) own text of the last failure.</summary>
        Public Property System As String
        Public Property message As New GErrorMessage

        Public Sub InitWithString(text As String)
            message.Message = text
        End Sub

        Public Sub InitWithString(text As String, level As GDeclaration.EErrorLevel, className As String, methodName As String)
            message.Message = text
            Me.Level = level
            [Class] = className
            Method = methodName
        End Sub
    End Class

    Public Class GErrorMessage
        Public Property Message As String
    End Class
End Namespace
