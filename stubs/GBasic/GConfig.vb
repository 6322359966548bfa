' Stand-in for GBasic.GConfig, the maker's INI file reader, and for the way GBasic reads Windows
' paths: "\" is a separator and names match whatever their case (GBPath).
Namespace GBasic
    Public Class GConfig
        Private _path As String

        Public Sub New()
        End Sub

        Public Sub New(path As String)
            Init(path)
        End Sub

        Public Sub Init(path As String)
            _path = GBPath.Resolve(path)
        End Sub

        ''' <summary>Fills value from [section] key=..., or with defaultValue when absent.</summary>
        Public Sub ReadString(section As String, key As String, defaultValue As String, ByRef value As String, flag As Boolean)
            Dim keys = ReadSection(section)
            If keys IsNot Nothing AndAlso keys.ContainsKey(key) Then
                value = keys(key)
            Else
                value = defaultValue
            End If
        End Sub

        ''' <summary>The keys of a section, or Nothing when the file or the section is absent.</summary>
        Friend Function ReadSection(section As String) As Dictionary(Of String, String)
            Dim keys As Dictionary(Of String, String) = Nothing
            Load().TryGetValue(section, keys)
            Return keys
        End Function

        Friend Function WriteString(section As String, key As String, value As String) As Boolean
            Dim sections = Load()
            If Not sections.ContainsKey(section) Then
                sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If
            sections(section)(key) = value
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_path))
                Dim text As New Text.StringBuilder
                For Each s In sections
                    text.AppendLine("[" & s.Key & "]")
                    For Each k In s.Value
                        text.AppendLine(k.Key & "=" & k.Value)
                    Next
                Next
                IO.File.WriteAllText(_path, text.ToString())
                Return True
            Catch ex As IO.IOException
                Return False
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End Function

        Private Function Load() As Dictionary(Of String, Dictionary(Of String, String))
            Dim sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            If _path Is Nothing OrElse Not IO.File.Exists(_path) Then Return sections
            Dim current As Dictionary(Of String, String) = Nothing
            For Each raw In IO.File.ReadAllLines(_path)
                Dim line = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim name = line.Substring(1, line.Length - 2).Trim()
                    If Not sections.TryGetValue(name, current) Then
                        current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        sections(name) = current
                    End If
                ElseIf current IsNot Nothing AndAlso line.Contains("="c) AndAlso Not line.StartsWith(";") Then
                    Dim i = line.IndexOf("="c)
                    current(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                End If
            Next
            Return sections
        End Function
    End Class

    Friend Module GBPath
        ''' <summary>
        ''' Reads a Windows path on this machine: "\" separates, and each existing name is matched
        ''' without regard to case. Names that do not exist yet are kept as written.
        ''' </summary>
        Function Resolve(path As String) As String
            If String.IsNullOrEmpty(path) Then Return path
            Dim parts = path.Replace("\"c, IO.Path.DirectorySeparatorChar).Split(IO.Path.DirectorySeparatorChar)
            Dim result = If(parts(0) = "", IO.Path.DirectorySeparatorChar.ToString(), parts(0))
            For i = 1 To parts.Length - 1
                If parts(i) = "" Then Continue For
                Dim name = parts(i)
                Dim candidate = IO.Path.Combine(result, name)
                If Not IO.File.Exists(candidate) AndAlso Not IO.Directory.Exists(candidate) AndAlso IO.Directory.Exists(result) Then
                    Dim match = IO.Directory.EnumerateFileSystemEntries(result).FirstOrDefault(
                        Function(e) String.Equals(IO.Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase))
                    If match IsNot Nothing Then candidate = match
                End If
                result = candidate
            Next
            Return result
        End Function
    End Module
End Namespace
