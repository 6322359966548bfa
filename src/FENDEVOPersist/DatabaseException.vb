Imports System.Text
Imports GBasic
Namespace FENDEVOPersist

    ''' <summary>
    ''' Exception indicating a database problem.
    ''' </summary>
    Public Class DatabaseException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>
        ''' The message has to be ready before the base constructor runs, so it is built by a shared
        ''' function.
        ''' </summary>
        Public Sub New(err As GBasic.GError)
            MyBase.New(GetErrorMessage(err))
        End Sub

        ''' <summary>
        ''' Begins with a fixed header line, then adds the error's message text and its System text
        ''' when each is non-empty. A Nothing err gives only the header, for example, and every part
        ''' ends with a line break from AppendLine.
        ''' </summary>
        Private Shared Function GetErrorMessage(err As GBasic.GError) As String
            Dim sb As StringBuilder = New System.Text.StringBuilder()
            sb.AppendLine("An error occurred querying the database")
            If err?.message IsNot Nothing AndAlso Not String.IsNullOrEmpty(err.message.Message) Then
                sb.AppendLine(err.message.Message)
            End If
            If err IsNot Nothing AndAlso Not String.IsNullOrEmpty(err.System) Then
                sb.AppendLine(err.System)
            End If
            Return sb.ToString()
        End Function
    End Class
End Namespace
