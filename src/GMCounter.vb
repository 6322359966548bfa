' Keeps named numeric counters in the Counter table, one row per CKey. Find loads a counter,
' Update overwrites its CValue, and AddNew inserts a new key. Every method uses the mdb passed in,
' not the global one, so the GCommit transaction opens on that same connection.
Imports GBasic
Imports GData

Friend Class GMCounter
    ''' <summary>
    ''' Succeeds only when exactly one row has this key. Counter must already exist, because it is
    ''' filled in place.
    ''' </summary>
    Public Function Find(ByVal Key As GBasic.GBString, ByVal mdb As GBasic.GMDB, ByRef Counter As GCounter) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldList()
        sSQL &= " FROM Counter"
        sSQL &= " WHERE CKey" & Key.VBtoSQLEgal
        Dim nbr As Integer
        bResult = mdb.ExecuteQueryWithResult(sSQL, result, nbr)
        bResult = bResult And nbr = 1
        If bResult Then
            InitWithResult(result, Counter)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            GGlobal.Error.Info = Key.Value
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    Public Function Update(ByVal Counter As GCounter, ByVal mdb As GBasic.GMDB, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = mdb.BeginTransaction
        If bResult Then
            ' CValue is joined in as a raw number. The value stored is exactly the one the caller
            ' set; nothing here adds to it.
            sSQL = "UPDATE Counter SET CValue=" & Counter.CValue
            sSQL &= " WHERE CKey" & Counter.CKey.VBtoSQLEgal
            bResult = mdb.ExecuteQuery(sSQL)
        End If
        If GCommit Then mdb.EndTransaction(bResult)
        Return bResult
    End Function
    Public Function AddNew(ByVal Counter As GCounter, ByVal mdb As GBasic.GMDB, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = mdb.BeginTransaction
        If bResult Then
            ' The column list reuses GetFieldList, so the values must follow its order: the key
            ' first, then the value.
            sSQL = "INSERT INTO Counter(" & GetFieldList() & ")"
            sSQL &= "VALUES (" & Counter.CKey.VBtoSQL
            sSQL &= "," & Counter.CValue
            sSQL &= ")"
            bResult = mdb.ExecuteQuery(sSQL)
        End If
        If GCommit Then mdb.EndTransaction(bResult)
        Return bResult
    End Function


    Private Function GetFieldList() As String
        Return "CKey, CValue"
    End Function

    Private Sub InitWithResult(ByVal result As GMDBResultSet, ByRef Counter As GCounter)
        With Counter
            .CKey.SQLToVB(result.rdoColumns("CKey").Value)
            ' CValue is assigned straight from the column value with no explicit conversion.
            .CValue = result.rdoColumns("CValue").Value
        End With
    End Sub
End Class
