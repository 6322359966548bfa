' Stand-in for GBasic's global object GB (class GGBasic, reached through GBGlobal.GB) and for the
' message table GMMessage. GB's paths come from the environment: GPATH (data: INI\, DB\) and
' G7PATH (install: ModelDB\, Message\); its language from GPATH\INI\GB.ini, [GB] Language=.
Namespace GBasic
    Public Class GBGlobal
        Private Shared ReadOnly _gb As New GGBasic

        Public ReadOnly Property GB As GGBasic
            Get
                Return _gb
            End Get
        End Property
    End Class

    Public Class GGBasic
        Public Enum EInitMessages
            FILEMISSING
        End Enum

        Public Shared Function MessageForInit(kind As EInitMessages) As String
            Select Case kind
                Case EInitMessages.FILEMISSING
                    Return "File missing:"
            End Select
            Return kind.ToString()
        End Function

        Public ReadOnly Property [Error] As New GError
        Public Property GPath As String
        Public Property G7Path As String
        Public Property Language As String

        Public Function Init(flag As Boolean) As Boolean
            Return InitFromWebService()
        End Function

        Public Function InitFromWebService() As Boolean
            GPath = Environment.GetEnvironmentVariable("GPATH")
            G7Path = Environment.GetEnvironmentVariable("G7PATH")
            If String.IsNullOrEmpty(GPath) OrElse String.IsNullOrEmpty(G7Path) Then
                [Error].InitWithString("GPATH and G7PATH must name the data and install folders", GDeclaration.EErrorLevel.FATAL, "GGBasic", "Init")
                Return False
            End If
            Language = ""
            Dim ini As New GConfig(GPath & "\INI\GB.ini")
            ini.ReadString("GB", "Language", "", Language, False)
            Return True
        End Function

        ''' <summary>A new reference on every read, unique across processes and runs.</summary>
        Public ReadOnly Property InternalRef As String
            Get
                Return Guid.NewGuid().ToString("N").ToUpperInvariant()
            End Get
        End Property

        Public Sub MakeDirectory(path As String)
            IO.Directory.CreateDirectory(GBPath.Resolve(path))
        End Sub

        ''' <summary>The file's name when it exists, "" otherwise.</summary>
        Public Function ExistFile(path As String) As String
            Dim resolved = GBPath.Resolve(path)
            Return If(IO.File.Exists(resolved), IO.Path.GetFileName(resolved), "")
        End Function

        Public Function CopyFile(source As String, destination As String) As Boolean
            Try
                IO.File.Copy(GBPath.Resolve(source), GBPath.Resolve(destination), True)
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                [Error].System = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A predicate on fieldName: LIKE the pattern made by GBString.TranslateLikeCriteria
        ''' (useLike), or equal to it; negate puts NOT before it.
        ''' </summary>
        Public Function CreateSQLLimitation(useLike As Boolean, fieldName As String, criteria As String, negate As Boolean) As String
            Dim literal = "'" & If(criteria, "").Replace("'", "''") & "'"
            Return fieldName & If(negate, " NOT", "") & If(useLike, " LIKE " & literal & " ESCAPE '\'", " = " & literal)
        End Function
    End Class

    ''' <summary>
    ''' Messages by number and sub-number, from a plain file: a [Messages] section of lines
    ''' "number,subnumber=text".
    ''' </summary>
    Public Class GMMessage
        Private _messages As Dictionary(Of String, String)

        Public Function Init(path As String) As Boolean
            If Not IO.File.Exists(GBPath.Resolve(path)) Then Return False
            _messages = New GConfig(path).ReadSection("Messages")
            Return _messages IsNot Nothing
        End Function

        Public Function FindMessage(number As Integer, subNumber As Integer) As String
            Dim text As String = ""
            If _messages IsNot Nothing Then _messages.TryGetValue(number & "," & subNumber, text)
            Return text
        End Function
    End Class
End Namespace
