' Stand-in for FENDEVOPublisher, another module of the product that publishes the ticket catalogue
' (not part of this library). It keeps one publisher for each version it is asked for and reports
' whether it could create it: a version must be given.
Public Class FENDEVOPublisher
    Private Shared ReadOnly _publishers As New HashSet(Of String)

    Public Shared Function CreateDTAPublisher(version As String) As Boolean
        If String.IsNullOrWhiteSpace(version) Then Return False
        _publishers.Add(version)
        Return True
    End Function
End Class
