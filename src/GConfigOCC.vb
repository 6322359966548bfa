''' <summary>
''' A row of table ConfigOCC: a partner's OCC access settings (see GMConfig's OCC functions).
''' </summary>
Public Class GConfigOCC
    ' --- Key ---
    Public Property Partner_CompanyCode As New GBasic.GBString
    Public Property Partner_Code As New GBasic.GBString
    ' --- Attributes ---
    Public Property URL As New GBasic.GBString
    Public Property ClientName As New GBasic.GBString
    Public Property UserName As New GBasic.GBString
    Public Property Password As New GBasic.GBString
End Class
