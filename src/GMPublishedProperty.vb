''' <summary>
''' Reads and writes rows of the PublishedProperty table, which holds key/value pairs for one
''' published ticket identified by company code and internal reference. Each method builds its SQL
''' as text and returns a Boolean. Find and the write methods use the shared GGlobal.MDB, while
''' GetAllByTicket runs on the connection it is given. The write methods start and end their own
''' transaction only when GCommit is True. Row data reaches GPublishedProperty objects through
''' InitWithResult, which reads exactly the columns named by GetFieldList.
''' </summary>
Friend Class GMPublishedProperty
    ''' <summary>
    ''' Fills PublishedProperty only when exactly one row matches the company code, internal
    ''' reference and key. Otherwise it returns False, leaves the object untouched and records the
    ''' error context.
    ''' </summary>
    Public Function Find(ByVal PublishedTicket_CompanyCode As GBasic.GBString, ByVal PublishedTicket_InternalRef As GBasic.GBString, ByVal Key As GBasic.GBString, ByRef PublishedProperty As GPublishedProperty) As Boolean

        Dim bSucceed As Boolean
        Dim strSQL As String
        Dim result As GBasic.GMDBResultSet = Nothing
        Dim LineCount As Integer

        strSQL = "SELECT " & Me.GetFieldList
        strSQL = strSQL & " FROM PublishedProperty"
        strSQL = strSQL & " WHERE PublishedTicket_CompanyCode" & PublishedTicket_CompanyCode.VBtoSQLEgal
        ' InternalRef is compared with an explicit "=" and VBtoSQL, while the other columns use
        ' VBtoSQLEgal, which supplies its own comparison.
        strSQL = strSQL & " AND PublishedTicket_InternalRef=" & PublishedTicket_InternalRef.VBtoSQL
        strSQL = strSQL & " AND PKey" & Key.VBtoSQLEgal

        bSucceed = GGlobal.MDB.ExecuteQueryWithResult(strSQL, result, LineCount)
        ' The line count turns a query that ran into a failure unless it found one row. A count of
        ' 0 or 2, for example, makes Find return False.
        bSucceed = bSucceed And (LineCount = 1)

        If bSucceed Then
            InitWithResult(result, PublishedProperty)
        Else
            GGlobal.Error.Class = Me.GetType.Name()
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = PublishedTicket_CompanyCode.Value & "  " & PublishedTicket_InternalRef.Value & " " & Key.Value
        End If

        ' The result set is closed on both paths; it may still be Nothing after a failed query.
        If result IsNot Nothing Then
            result.Close()
        End If

        Find = bSucceed

    End Function

    ''' <summary>
    ''' Inserts one row with all four columns. When GCommit is True and BeginTransaction fails, the
    ''' insert is skipped, and EndTransaction is still called, with False.
    ''' </summary>
    Public Function AddNew(ByVal PublishedProperty As GPublishedProperty, ByVal GCommit As Boolean) As Boolean
        Dim strSQL As String
        Dim bSucceed As Boolean

        bSucceed = True

        If GCommit Then
            bSucceed = GGlobal.MDB.BeginTransaction
        End If

        If bSucceed Then
            strSQL = "INSERT INTO PublishedProperty(PublishedTicket_CompanyCode,PublishedTicket_InternalRef,PKey,PValue)"
            strSQL = strSQL & "VALUES (" & PublishedProperty.PublishedTicket_CompanyCode.VBtoSQL
            strSQL = strSQL & "," & PublishedProperty.PublishedTicket_InternalRef.VBtoSQL
            strSQL = strSQL & "," & PublishedProperty.PKey.VBtoSQL
            strSQL = strSQL & "," & PublishedProperty.PValue.VBtoSQL
            strSQL = strSQL & ")"


            bSucceed = GGlobal.MDB.ExecuteQuery(strSQL)
        End If

        If GCommit Then
            ' The outcome of the statement is passed to EndTransaction, so one call ends the
            ' transaction whether the insert succeeded or not.
            GGlobal.MDB.EndTransaction(bSucceed)
        End If

        AddNew = bSucceed
    End Function

    ''' <summary>
    ''' Removes the row matching the object's company code, internal reference and key; PValue plays
    ''' no part in the match.
    ''' </summary>
    Public Function Delete(ByVal PublishedProperty As GPublishedProperty, ByVal GCommit As Boolean) As Boolean
        Dim strSQL As String
        Dim bSucceed As Boolean

        bSucceed = True

        If GCommit Then
            bSucceed = GGlobal.MDB.BeginTransaction
        End If

        If bSucceed Then
            strSQL = "DELETE FROM PublishedProperty"
            strSQL = strSQL & " WHERE PublishedTicket_CompanyCode" & PublishedProperty.PublishedTicket_CompanyCode.VBtoSQLEgal
            strSQL = strSQL & " AND PublishedTicket_InternalRef=" & PublishedProperty.PublishedTicket_InternalRef.VBtoSQL
            strSQL = strSQL & " AND PKey" & PublishedProperty.PKey.VBtoSQLEgal

            bSucceed = GGlobal.MDB.ExecuteQuery(strSQL)
        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(bSucceed)
        End If

        Delete = bSucceed
    End Function

    ''' <summary>
    ''' Removes every property of one ticket. Here the internal reference is a GBDouble, while Find
    ''' takes it as a GBString.
    ''' </summary>
    Public Function DeleteAllByTicket(ByVal PublishedTicket_CompanyCode As GBasic.GBString, ByVal PublishedTicket_InternalRef As GBasic.GBDouble, ByVal GCommit As Boolean) As Boolean
        Dim strSQL As String
        Dim bSucceed As Boolean

        bSucceed = True

        If GCommit Then
            bSucceed = GGlobal.MDB.BeginTransaction
        End If

        If bSucceed Then
            strSQL = "DELETE FROM PublishedProperty"
            strSQL = strSQL & " WHERE PublishedTicket_CompanyCode" & PublishedTicket_CompanyCode.VBtoSQLEgal
            strSQL = strSQL & " AND PublishedTicket_InternalRef=" & PublishedTicket_InternalRef.VBtoSQL

            bSucceed = GGlobal.MDB.ExecuteQuery(strSQL)
        End If

        If GCommit Then
            GGlobal.MDB.EndTransaction(bSucceed)
        End If

        DeleteAllByTicket = bSucceed

    End Function

    ''' <summary>
    ''' Appends one GPublishedProperty per row to the caller's collection, keyed by PKey, using the
    ''' given mdb rather than GGlobal.MDB. The collection is not cleared first, so existing entries
    ''' stay. A query that succeeds with no rows returns True and adds nothing.
    ''' </summary>
    Public Function GetAllByTicket(ByVal PublishedTicket As GPublishedTicket, ByVal mdb As GBasic.GMDB, ByRef PublishedProperties As GCollectionGPublishedProperty) As Boolean

        Dim bSucceed As Boolean
        Dim strSQL As String
        Dim Result As GBasic.GMDBResultSet = Nothing
        Dim LineCount As Integer

        strSQL = "SELECT " & Me.GetFieldList
        strSQL = strSQL & " FROM PublishedProperty"
        strSQL = strSQL & " WHERE PublishedTicket_CompanyCode" & PublishedTicket.CompanyCode.VBtoSQLEgal
        strSQL = strSQL & " AND PublishedTicket_InternalRef=" & PublishedTicket.InternalRef.VBtoSQL

        bSucceed = mdb.ExecuteQueryWithResult(strSQL, Result, LineCount)

        If bSucceed Then
            While Not Result.EOF
                Dim PublishedProperty As New GPublishedProperty()
                InitWithResult(Result, PublishedProperty)
                PublishedProperties.Add(PublishedProperty, PublishedProperty.PKey.Value, Nothing, Nothing)
                ' InitWithResult does not move the cursor, so this loop must advance it or it
                ' would never reach EOF.
                Result.MoveNext()
            End While

        Else
            GGlobal.Error.Class = Me.GetType.Name()
            GGlobal.Error.Method = System.Reflection.MethodBase.GetCurrentMethod.Name
            GGlobal.Error.Info = PublishedTicket.CompanyCode.Value & "  " & PublishedTicket.InternalRef.Value
        End If

        If Result IsNot Nothing Then
            Result.Close()
        End If

        GetAllByTicket = bSucceed
    End Function

    ''' <summary>
    ''' Both SELECTs use this list, so InitWithResult can read every column by name.
    ''' </summary>
    Private Function GetFieldList() As String
        GetFieldList = "PublishedTicket_CompanyCode,PublishedTicket_InternalRef,PKey,PValue"
    End Function

    ''' <summary>
    ''' Copies the current row into the existing object's fields through SQLToVB. It neither creates
    ''' the object nor moves to the next row.
    ''' </summary>
    Private Sub InitWithResult(ByVal result As GBasic.GMDBResultSet, ByRef PublishedProperty As GPublishedProperty)

        PublishedProperty.PublishedTicket_CompanyCode.SQLToVB(result.rdoColumns("PublishedTicket_CompanyCode").Value)
        PublishedProperty.PublishedTicket_InternalRef.SQLToVB(result.rdoColumns("PublishedTicket_InternalRef").Value)

        PublishedProperty.PKey.SQLToVB(result.rdoColumns("PKey").Value)
        PublishedProperty.PValue.SQLToVB(result.rdoColumns("PValue").Value)

    End Sub

End Class
