' Stand-in for GBasic.GMDB, the maker's database connection over an ODBC DSN, and its result set
' GMDBResultSet. It runs every statement on SQLite (Microsoft.Data.Sqlite): the DSN's database file
' (see GDsn), SQL Server's forms of the library's SQL put into SQLite's, values typed by the
' columns' declared SQL Server types, nesting transactions.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace GBasic
    Public Class GMDB
        Implements IDisposable

        Private _connection As SqliteConnection
        Private _baseType As GDeclaration.EDBDriverType
        Private _depth As Integer
        Private _rollback As Boolean
        Private _manageOfflineMode As Boolean

        Public Function Init(dsn As String) As Boolean
            Dispose()
            Dim entry = GDsn.GetDSN(dsn)
            If entry Is Nothing Then Return Fail("Data source name not found: " & dsn)
            _baseType = entry.BaseType
            Try
                Dim connection As New SqliteConnection(New SqliteConnectionStringBuilder With {
                    .DataSource = entry.DatabaseFile, .Mode = SqliteOpenMode.ReadWrite, .DefaultTimeout = 5}.ToString())
                connection.Open()
                _connection = connection
                Return True
            Catch ex As SqliteException
                Return Fail(ex.Message)
            End Try
        End Function

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connection IsNot Nothing AndAlso _connection.State = Data.ConnectionState.Open
            End Get
        End Property

        Public ReadOnly Property BaseType As GDeclaration.EDBDriverType
            Get
                Return _baseType
            End Get
        End Property

        Public Sub SetManageOfflineMode(manageOfflineMode As Boolean)
            _manageOfflineMode = manageOfflineMode
        End Sub

        ''' <summary>SQLite's text is Unicode already, so the query needs no N'' literals.</summary>
        Public Function MakeQueryUnicode(query As String) As String
            Return query
        End Function

        Public Function ExecuteQuery(sql As String) As Boolean
            Return Run(Function(command) command.ExecuteNonQuery() >= 0, sql)
        End Function

        Public Function ExecuteQueryWithResultNoNbr(sql As String, ByRef result As GMDBResultSet) As Boolean
            Return ExecuteQueryWithResult(sql, result, 0)
        End Function

        ''' <summary>
        ''' Reads every row, so that nbr is the row count. A failed query gives an empty result.
        ''' </summary>
        Public Function ExecuteQueryWithResult(sql As String, ByRef result As GMDBResultSet, ByRef nbr As Integer) As Boolean
            Dim rows As New GMDBResultSet
            Dim ok = Run(Function(command)
                             Using reader = command.ExecuteReader()
                                 rows.Load(reader)
                             End Using
                             Return True
                         End Function, sql)
            If Not ok Then rows = New GMDBResultSet
            result = rows
            nbr = rows.RowCount
            Return ok
        End Function

        ''' <summary>Writes a binary column of the rows that whereClause (" WHERE ...") selects.</summary>
        Public Function UpdateBlob(table As String, column As String, whereClause As String, data As Byte()) As Boolean
            Return Run(Function(command)
                           command.Parameters.AddWithValue("@data", If(data, CObj(DBNull.Value)))
                           Return command.ExecuteNonQuery() >= 0
                       End Function, "UPDATE " & table & " SET " & column & " = @data" & whereClause)
        End Function

        ''' <summary>
        ''' Only the outermost call begins a transaction; inner calls count.
        ''' </summary>
        Public Function BeginTransaction() As Boolean
            If _depth = 0 Then
                If Not ExecuteQuery("BEGIN") Then Return False
                _rollback = False
            End If
            _depth += 1
            Return True
        End Function

        ''' <summary>
        ''' The outermost call commits, or rolls back if any level ended with False. With no
        ''' transaction open, nothing changes.
        ''' </summary>
        Public Function EndTransaction(commit As Boolean) As Boolean
            If _depth = 0 Then Return True
            If Not commit Then _rollback = True
            _depth -= 1
            If _depth > 0 Then Return commit
            If _rollback Then
                ExecuteQuery("ROLLBACK")
                Return False
            End If
            Return ExecuteQuery("COMMIT")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _connection IsNot Nothing Then
                _connection.Dispose()
                _connection = Nothing
            End If
            _depth = 0
        End Sub

        Private Function Run(action As Func(Of SqliteCommand, Boolean), sql As String) As Boolean
            If _connection Is Nothing Then Return Fail("The connection is not open")
            Try
                Using command = _connection.CreateCommand()
                    command.CommandText = ToSQLite(sql)
                    Return action(command)
                End Using
            Catch ex As SqliteException
                Return Fail(ex.Message)
            End Try
        End Function

        Private Shared Function Fail(message As String) As Boolean
            Dim gb As New GBGlobal
            gb.GB.Error.System = message
            Return False
        End Function

        ''' <summary>
        ''' SQL Server's forms that the library writes, in SQLite's: UPDATE [T] SET [T].c=... FROM
        ''' [T], [U] WHERE ... (no qualified SET column, the target not repeated in FROM),
        ''' LEFT(x, n) and (SELECT ...) UNION (SELECT ...).
        ''' </summary>
        Friend Shared Function ToSQLite(sql As String) As String
            Dim update = Regex.Match(sql, "^\s*UPDATE\s+(\[?(\w+)\]?)\s+SET\s+(.*?)\s+FROM\s+(.*?)\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If update.Success Then
                Dim target = update.Groups(2).Value
                Dim qualifier = "(\[" & target & "\]|\b" & target & ")\."
                Dim setList = Regex.Replace(update.Groups(3).Value, "(^|,)\s*" & qualifier, "$1", RegexOptions.IgnoreCase)
                Dim fromList = update.Groups(4).Value.Split(","c).Select(Function(t) t.Trim()).
                    Where(Function(t) Not String.Equals(t.Trim("["c, "]"c), target, StringComparison.OrdinalIgnoreCase))
                sql = "UPDATE " & update.Groups(1).Value & " SET " & setList &
                    If(fromList.Any(), " FROM " & String.Join(", ", fromList), "") & " WHERE " & update.Groups(5).Value
            End If
            ' Only a LEFT whose first argument holds no comma or parenthesis is rewritten. A call
            ' such as LEFT(UPPER(x), 3), which SQL Server accepts, reaches SQLite unchanged, and
            ' SQLite has no LEFT function.
            sql = Regex.Replace(sql, "\bLEFT\s*\(\s*([^,()]+?)\s*,", "substr($1, 1,", RegexOptions.IgnoreCase)
            If Regex.IsMatch(sql, "^\s*\(\s*SELECT\b.*\)\s*UNION\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
                sql = Regex.Replace(sql, "\)\s*UNION\s*\(\s*SELECT\b", " UNION SELECT", RegexOptions.IgnoreCase)
                sql = Regex.Replace(Regex.Replace(sql, "^\s*\(\s*SELECT\b", "SELECT", RegexOptions.IgnoreCase), "\)\s*$", "")
            End If
            Return sql
        End Function
    End Class

    ''' <summary>The rows of a query, read through rdoColumns(name).Value from the current row.</summary>
    Public Class GMDBResultSet
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _rows As New List(Of Object())
        Private _position As Integer

        Friend Sub Load(reader As SqliteDataReader)
            For i = 0 To reader.FieldCount - 1
                _names.Add(reader.GetName(i))
            Next
            Do While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                For i = 0 To reader.FieldCount - 1
                    row(i) = TypedValue(reader, i)
                Next
                _rows.Add(row)
            Loop
        End Sub

        Friend ReadOnly Property RowCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _position >= _rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If Not EOF Then _position += 1
        End Sub

        Public Sub Close()
            _rows.Clear()
            _position = 0
        End Sub

        Public ReadOnly Property rdoColumns(name As String) As GMDBColumn
            Get
                Dim index = _names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Throw New ArgumentException("No column " & name & " in the result set")
                If EOF Then Throw New InvalidOperationException("No current row")
                Return New GMDBColumn(_rows(_position)(index))
            End Get
        End Property

        ''' <summary>The value as SQL Server's driver types it, from the column's declared type.</summary>
        Private Shared Function TypedValue(reader As SqliteDataReader, i As Integer) As Object
            If reader.IsDBNull(i) Then Return DBNull.Value
            Dim raw = reader.GetValue(i)
            Dim declared = reader.GetDataTypeName(i).ToUpperInvariant()
            If declared.Contains("("c) Then declared = declared.Substring(0, declared.IndexOf("("c)).Trim()
            Dim invariant = Globalization.CultureInfo.InvariantCulture
            Select Case declared
                Case "INT", "INTEGER"
                    Dim n = Convert.ToInt64(raw, invariant)
                    ' SQL Server's INT never leaves Integer's range, but SQLite keeps any 64-bit
                    ' integer in a column declared INT. Such a value comes back as a Long here
                    ' instead of an Integer.
                    If n >= Integer.MinValue AndAlso n <= Integer.MaxValue Then Return CInt(n)
                    Return n
                Case "SMALLINT" : Return Convert.ToInt16(raw, invariant)
                Case "BIGINT" : Return Convert.ToInt64(raw, invariant)
                Case "BIT" : Return GBBoolean.ConvertFromSQL(raw)
                Case "DATETIME", "DATE", "TIME", "SMALLDATETIME" : Return GBDate.ConvertDateFromSQL(raw)
                Case "DECIMAL", "NUMERIC", "MONEY" : Return Convert.ToDecimal(raw, invariant)
                Case "FLOAT", "REAL" : Return Convert.ToDouble(raw, invariant)
                Case "IMAGE", "VARBINARY", "BLOB" : Return reader.GetFieldValue(Of Byte())(i)
                Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT" : Return Convert.ToString(raw, invariant)
            End Select
            Return raw
        End Function
    End Class

    Public Class GMDBColumn
        Public ReadOnly Property Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class
End Namespace
