''' <summary>
''' Module for (CRUD) Create, Retrieve, Update and Delete SQL Operation on SupportedManufacturer table
''' </summary>
Public Class GMSupportedManufacturer

    ''' <summary>
    ''' Builds one GSupportedManufacturer per row whose CompanyCode matches, in the order the
    ''' database returns them. A failed query and a company with no rows both give an empty list, so
    ''' callers cannot tell the two apart from the result.
    ''' </summary>
    Public Function GetManufacturers(mdb As GBasic.GMDB, CompanyCode As GBasic.GBString) As List(Of GSupportedManufacturer)
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim manufacturers As New List(Of GSupportedManufacturer)

        Dim Sql As String
        Sql = "SELECT " + GetFieldList()
        Sql = Sql & " FROM SupportedManufacturer"
        Sql = Sql & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal()

        If (mdb.ExecuteQueryWithResultNoNbr(Sql, result)) Then
            While Not result.EOF
                ' A fresh object per row keeps list entries from sharing one instance; MoveNext
                ' after the copy advances to the next row until EOF.
                Dim manufacturer As GSupportedManufacturer = New GSupportedManufacturer
                InitWithResult(result, manufacturer)
                manufacturers.Add(manufacturer)
                result.MoveNext()
            End While
        End If

        ' The set is closed whether or not rows were read; result is still Nothing only if the
        ' query never produced one.
        If Not result Is Nothing Then
            Call result.Close()
        End If

        Return manufacturers
    End Function

    ''' <summary>
    ''' The VALUES order has to follow GetFieldList. GCommit True opens its own transaction,
    ''' committed or undone from the insert's outcome; False joins the caller's transaction.
    ''' </summary>
    Public Function AddNew(SupportedManufacturer As GSupportedManufacturer, GCommit As Boolean) As Boolean
        AddNew = True

        If GCommit Then
            AddNew = GGlobal.MDB.BeginTransaction()
        End If
        If AddNew Then
            With SupportedManufacturer
                Dim Sql = "INSERT INTO SupportedManufacturer(" + GetFieldList() + ")"
                Sql = Sql & "VALUES (" & .CompanyCode.VBtoSQL()
                Sql = Sql & "," & .ManufacturerCode.VBtoSQL()
                Sql = Sql & "," & .ManufacturerLabel.VBtoSQL()
                Sql = Sql & ")"
                AddNew = GGlobal.MDB.ExecuteQuery(Sql)
            End With
        End If

        If GCommit Then
            Call GGlobal.MDB.EndTransaction(AddNew)
        End If
    End Function

    ''' <summary>
    ''' Removes every row for the company; a company with no rows still runs the statement. Follows
    ''' the same transaction pattern as AddNew.
    ''' </summary>
    Public Function DeleteAllFromCompany(CompanyCode As GBasic.GBString, GCommit As Boolean) As Boolean
        DeleteAllFromCompany = True

        If GCommit Then
            DeleteAllFromCompany = GGlobal.MDB.BeginTransaction()
        End If
        If DeleteAllFromCompany Then
            Dim sql As String
            sql = "DELETE FROM SupportedManufacturer"
            sql = sql & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal()
            DeleteAllFromCompany = GGlobal.MDB.ExecuteQuery(sql)
        End If

        If GCommit Then
            Call GGlobal.MDB.EndTransaction(DeleteAllFromCompany)
        End If
    End Function


    ''' <summary>
    ''' Provides the column order shared by the SELECT in GetManufacturers and the INSERT in AddNew.
    ''' </summary>
    Private Function GetFieldList() As String
        GetFieldList = "CompanyCode,ManufacturerCode,ManufacturerLabel"
    End Function

    Private Sub InitWithResult(result As GBasic.GMDBResultSet, ByRef SupportedManufacturer As GSupportedManufacturer)
        With SupportedManufacturer
            .CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
            .ManufacturerCode.SQLToVB(result.rdoColumns("ManufacturerCode").Value)
            .ManufacturerLabel.SQLToVB(result.rdoColumns("ManufacturerLabel").Value)
        End With
    End Sub

End Class
