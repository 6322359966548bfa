' Reads, inserts and deletes SupportedChipType rows as GSupportedChipType objects. GetChipTypes
' builds a SELECT for one company from the GetFieldList columns and turns each row into an object
' through InitWithResult. AddNew and DeleteAllFromCompany write through GGlobal.MDB rather than a
' passed connection. Each writer opens and ends its own transaction only when GCommit is True;
' otherwise it runs inside whatever transaction the caller holds.
Imports GBasic
Imports GData

Public Class GMSupportedChipType

#Region "DAO"
    Public Function GetChipTypes(ByVal mdb As GBasic.GMDB, ByVal CompanyCode As GBasic.GBString) As List(Of GSupportedChipType)
        Dim GNoError As Boolean
        Dim GLst As List(Of GSupportedChipType)
        Dim GSQL As String
        Dim rs As GMDBResultSet = Nothing

        GLst = New List(Of GSupportedChipType)

        GSQL = "SELECT " & GetFieldList()

        GSQL &= " FROM SupportedChipType"

        ' The text after the column name, comparison included, comes from VBtoSQLEgal, so no
        ' operator is written here.
        GSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal()

        ' If the query fails, GLst stays empty, so callers can't tell an error from a company with
        ' no chip types.
        GNoError = mdb.ExecuteQueryWithResultNoNbr(GSQL, rs)

        If GNoError Then
            Do While Not rs.EOF
                Dim GItm = New GSupportedChipType
                InitWithResult(rs, GItm)
                GLst.Add(GItm)
                rs.MoveNext()
            Loop
        End If

        ' rs starts as Nothing and is closed only if the query set it, whether or not the query
        ' reported success.
        If rs Is Nothing = False Then rs.Close()
        Return GLst

    End Function

    ''' <summary>
    ''' Adds SupportedChipType to DB with error management
    ''' </summary>
    Public Function AddNew(ByVal SupportedChipType As GSupportedChipType, ByVal GCommit As Boolean) As Boolean
        Dim GNoError As Boolean = True

        ' With GCommit False, the caller owns the transaction and this method only runs the
        ' statement.
        If GCommit Then
            GNoError = GGlobal.MDB.BeginTransaction
        End If

        If GNoError Then
            Dim GSQL As String

            GSQL = "INSERT INTO SupportedChipType(" & GetFieldList() & ")"

            GSQL &= "VALUES "
            GSQL &= "(" & SupportedChipType.CompanyCode.VBtoSQL
            ' ChipTypeCode is an Int32 and goes in as its plain number text, and the value order
            ' must match GetFieldList.
            GSQL &= "," & SupportedChipType.ChipTypeCode
            GSQL &= "," & SupportedChipType.ChipTypeLabel.VBtoSQL
            GSQL &= ")"

            GNoError = GGlobal.MDB.ExecuteQuery(GSQL)
        End If

        If GCommit Then
            ' The statement's outcome is handed to EndTransaction together with the transaction
            ' this method began.
            GGlobal.MDB.EndTransaction(GNoError)
        End If

        Return GNoError
    End Function

    ''' <summary>
    ''' Deletes all SupportedChipType rows of a company from DB with error management
    ''' </summary>
    Public Function DeleteAllFromCompany(ByVal CompanyCode As GBasic.GBString, ByVal GCommit As Boolean) As Boolean
        Dim GNoError As Boolean = True

        If GCommit Then
            GNoError = GGlobal.MDB.BeginTransaction
        End If

        If GNoError Then
            Dim GSQL As String = "DELETE FROM SupportedChipType"
            GSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal()

            GNoError = GGlobal.MDB.ExecuteQuery(GSQL)
        End If


        If GCommit Then
            GGlobal.MDB.EndTransaction(GNoError)
        End If

        Return GNoError
    End Function

    ''' <summary>
    ''' The SELECT and the INSERT share this list, so reordering it means reordering the VALUES in
    ''' AddNew.
    ''' </summary>
    Private Function GetFieldList() As String
        Return "CompanyCode,ChipTypeCode,ChipTypeLabel"
    End Function

    Private Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, ByRef SupportedChipType As GSupportedChipType)
        ' SQLToVB fills the GBString that the property returns, which works because the getter
        ' hands out the object's own instance.
        SupportedChipType.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
        ' CInt throws on a DBNull value, and that exception leaves GetChipTypes without closing
        ' rs.
        SupportedChipType.ChipTypeCode = CInt(result.rdoColumns("ChipTypeCode").Value)
        SupportedChipType.ChipTypeLabel.SQLToVB(result.rdoColumns("ChipTypeLabel").Value)
    End Sub

#End Region
End Class
