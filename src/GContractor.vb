''' <summary>
''' A row of table Contractor: the contractor XML stored for a partner contract (see GMContractor).
''' </summary>
Public Class GContractor
    ' --- Key ---
    Public Property Partner_CompanyCode As New GBasic.GBString
    Public Property Partner_Code As New GBasic.GBString
    Public Property Contract_CompanyCode As New GBasic.GBString
    Public Property Contract_Code As New GBasic.GBString
    ' --- Attributes ---
    Public Property InsertDate As New GBasic.GBDate
    Public Property Contractor As New GBasic.GBString
End Class
