''' <summary>
''' Extends the company configuration with a host name, a port, issuer and receiver IDs (both
''' default to 1) and a day-change date. Update runs the base save, then adds the HS2 record,
''' skipping that add if the base save failed. When GCommit is True, both steps run in one
''' transaction whose end receives the result.
''' </summary>
Public Class GHS2Config
    Inherits FendeVo.GConfig

    Public Sub New(CompanyCode As String)
        MyBase.New(CompanyCode)
    End Sub

#Region " Public Properties "

    Public HostName As New GBasic.GBString
    Public PortNumber As Integer
    Public IssuerId As Integer = 1
    Public ReceiverId As Integer = 1
    Public DayChange As New GBasic.GBDate

#End Region ' Public Properties

    Public Overrides Function Update(ByVal GCommit As Boolean) As Boolean

        Update = True

        If (GCommit = True) Then
            Update = FendeVo.GGlobal.MDB.BeginTransaction()
        End If

        If (Update = True) Then
            ' Base update
            Update = MyBase.Update(False)
        End If

        If (Update = True) Then
            Update = FendeVo.GGlobal.MConfig.AddNewHS2(Me, False)
        End If

        If (GCommit = True) Then
            FendeVo.GGlobal.MDB.EndTransaction(Update)
        End If

    End Function

End Class
