Imports GDeclaration
Imports GBasicCS
Imports GBasic

Namespace FENDEVOPersist
''' <summary>
''' Copies host, port, issuer, receiver and day-change settings from a GHS2Config into read-only
''' properties.
''' </summary>
Public Class ConfigHS2
    Inherits Config
    Private _HostName As String
    Private _PortNumber As Integer
    Private _IssuerId As Integer
    Private _ReceiverId As Integer
    Private _DayChange As Date

    Sub New(config As GHS2Config)
        MyBase.New(config)
        ' A missing host name becomes Nothing through ?., but DayChange.Value below has no such
        ' guard, so the source must supply a day-change value.
        _HostName = config.HostName?.Value
        ' The numeric settings are copied straight from the source object.
        _PortNumber = config.PortNumber
        _IssuerId = config.IssuerId
        _ReceiverId = config.ReceiverId
        _DayChange = config.DayChange.Value
    End Sub

    Public ReadOnly Property HostName As String
        Get
            Return _HostName
        End Get
    End Property

    Public ReadOnly Property PortNumber As Integer
        Get
            Return _PortNumber
        End Get
    End Property

    Public ReadOnly Property IssuerId As Integer
        Get
            Return _IssuerId
        End Get
    End Property

    Public ReadOnly Property ReceiverId As Integer
        Get
            Return _ReceiverId
        End Get
    End Property

    Public ReadOnly Property DayChange As Date
        Get
            Return _DayChange
        End Get
    End Property

End Class
End Namespace
