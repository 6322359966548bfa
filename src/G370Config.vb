''' <summary>
''' Extends the shared company configuration with a URL and a collection of web cash desks, and
''' saves them all together. Update first runs the base save, then adds the 370 record, then adds
''' each web cash desk, stopping at the first failure. When GCommit is True, every step runs inside
''' one transaction, and the overall result is passed to EndTransaction.
''' </summary>
Public Class G370Config
    Inherits FendeVo.GConfig

    Public Sub New(CompanyCode As String)
        MyBase.New(CompanyCode)
    End Sub

#Region " Public Properties "

    Public Url As New GBasic.GBString
    Public WebCashDesks As New GCollectionG370WebCashDesk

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
            Update = FendeVo.GGlobal.MConfig.AddNew370(Me, False)
        End If

        If (Update = True) Then
            For Each webCashDesk As G370WebCashDesk In WebCashDesks
                Update = FendeVo.GGlobal.M370WebCashDesk.AddNew(webCashDesk, False)
                If Not Update Then
                    Exit For
                End If
            Next
        End If

        If (GCommit = True) Then
            FendeVo.GGlobal.MDB.EndTransaction(Update)
        End If

    End Function

End Class
