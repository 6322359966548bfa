Imports GDeclaration
Imports GBasicCS
Imports GBasic

Namespace FENDEVOPersist
''' <summary>
''' Extends Config with a URL and the web cash desks set up for it.
''' </summary>
Public Class Config370
    Inherits Config
    Private _Url As String
    Private _WebCashDesks As IEnumerable(Of WebCashDesk370)

    Sub New(config As G370Config)
        MyBase.New(config)
        _Url = config.Url?.Value
        ' Starting from an empty list means WebCashDesks is never Nothing, even when the source
        ' has no desks. OfType drops entries that are not G370WebCashDesk, and ToList builds the
        ' wrappers once, here.
        Dim result As New List(Of WebCashDesk370)
        If config.WebCashDesks IsNot Nothing Then
            result = config.WebCashDesks.OfType(Of G370WebCashDesk).Select(Function(w) New WebCashDesk370(w)).ToList()
        End If
        _WebCashDesks = result
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return _Url
        End Get
    End Property

    Public ReadOnly Property WebCashDesks As IEnumerable(Of WebCashDesk370)
        Get
            Return _WebCashDesks
        End Get
    End Property
End Class
End Namespace
