' Stand-in for SQL Server Compact (System.Data.SqlServerCe): hands the work on to SQLite (Mono.Data.Sqlite) on the same .sdf file.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    ' LINQ to SQL reaches this through DbProviderFactories, invariant name System.Data.SqlServerCe.3.5, when given a .sdf path.
    Public NotInheritable Class SqlCeProviderFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlCeProviderFactory()

        ''' <summary>
        ''' Only connections come from this factory; DbProviderFactory's other Create methods keep
        ''' their base behaviour and give Nothing, while SQL Server Compact's factory makes its own
        ''' commands and parameters.
        ''' </summary>
        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlCeConnection()
        End Function
    End Class

    Public Class SqlCeConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New SqliteConnection()
        Private _connectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ' The .sdf file named by "Data Source", with the path separators of this machine.
        Friend Shared Function Fichier(connectionString As String) As String
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Return CStr(b("Data Source")).Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Friend Shared Function ChaineSqlite(connectionString As String, failIfMissing As Boolean) As String
            Return New SqliteConnectionStringBuilder With {.DataSource = Fichier(connectionString), .FailIfMissing = failIfMissing}.ToString()
        End Function

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
                ' Only Data Source is carried over, so keys such as Password are dropped, while
                ' SQL Server Compact honours them.
                Inner.ConnectionString = ChaineSqlite(value, True)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Fichier(_connectionString)
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            SqlCeException.Sur(Sub() Inner.Open())
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level asked for is not passed on, and the SQLite transaction uses its
            ' own default.
            Return New SqlCeTransaction(Me, Inner.BeginTransaction())
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand

        Private ReadOnly _inner As New SqliteCommand()
        Private _connection As SqlCeConnection
        Private _parameters As SqlCeParameterCollection
        Private _transaction As SqlCeTransaction

        Public Overrides Property CommandText As String

        ' The catalogue views that the program reads, drawn from SQLite's own catalogue; names compare without case as in SQL Server Compact.
        Private Const Tables As String = "(SELECT name COLLATE NOCASE AS TABLE_NAME, type COLLATE NOCASE AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite~_%' ESCAPE '~')"
        ''' <summary>
        ''' DATA_TYPE is the declared type cut at its first bracket, then trimmed and lowered:
        ''' NVARCHAR(100) gives nvarchar, and a key rewritten from IDENTITY gives integer rather
        ''' than int. Only these six columns exist, while SQL Server Compact's view has more, such
        ''' as CHARACTER_MAXIMUM_LENGTH.
        ''' </summary>
        Private Const Colonnes As String = "(SELECT m.name COLLATE NOCASE AS TABLE_NAME, c.name COLLATE NOCASE AS COLUMN_NAME, c.cid + 1 AS ORDINAL_POSITION, " &
            "lower(trim(substr(c.type, 1, instr(c.type || '(', '(') - 1))) AS DATA_TYPE, CASE c.""notnull"" WHEN 0 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, " &
            "c.dflt_value AS COLUMN_DEFAULT FROM sqlite_master AS m JOIN pragma_table_info(m.name) AS c WHERE m.type = 'table')"

        ' The few SQL Server Compact forms that SQLite writes otherwise.
        Private Shared Function Dialecte(sql As String) As String
            sql = Regex.Replace(sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "CONVERT\((\w+),\s*([^()]*(?:\([^()]*\))?[^()]*)\)", "CAST($2 AS $1)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.TABLES\b", Tables, RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.COLUMNS\b", Colonnes, RegexOptions.IgnoreCase)
            ' SQLite's NOCASE folds only ASCII letters, so É and é still compare unequal here,
            ' unlike SQL Server Compact's case-insensitive collation.
            If Regex.IsMatch(sql, "^\s*(CREATE|ALTER) TABLE ", RegexOptions.IgnoreCase) Then
                ' Text compares without case, as in SQL Server Compact; an identity key becomes SQLite's own row id.
                sql = Regex.Replace(sql, "\b(N?VARCHAR|N?CHAR|NTEXT)\b(\(\w+\))?", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
                ' The seed and step of IDENTITY are dropped, so numbering starts at 1 and goes up
                ' by 1: [Id] int NOT NULL IDENTITY(100,1) becomes [Id] INTEGER PRIMARY KEY
                ' AUTOINCREMENT and starts at 1, not 100.
                Dim ddl = Regex.Replace(sql, "\w+ NOT NULL IDENTITY(\(\d+, *\d+\))?", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
                ' The table's separate PRIMARY KEY constraint is removed, since the rewritten
                ' column is now the key.
                If ddl <> sql Then sql = Regex.Replace(ddl, ",\s*CONSTRAINT \[[^\]]+\] PRIMARY KEY \(\[[^\]]+\]\)", "")
            End If
            ' Only a TOP just after the statement's opening SELECT, with an optional DISTINCT, is
            ' moved to a LIMIT at the end: SELECT TOP 5 * FROM T gives SELECT * FROM T LIMIT 5.
            Dim top = Regex.Match(sql, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\S+?)\s*\)?\s", RegexOptions.IgnoreCase)
            If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
            Return sql
        End Function

        Private Sub TexteSqlite()
            _inner.CommandText = Dialecte(CommandText)
        End Sub

        Public Overrides Property CommandTimeout As Integer
            Get
                Return _inner.CommandTimeout
            End Get
            Set(value As Integer)
                _inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return _inner.CommandType
            End Get
            Set(value As CommandType)
                _inner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return _inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                _inner.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(value As DbConnection)
                _connection = value
                _inner.Connection = If(_connection Is Nothing, Nothing, _connection.Inner)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaction
            End Get
            Set(value As DbTransaction)
                _transaction = value
                _inner.Transaction = If(_transaction Is Nothing, Nothing, _transaction.Inner)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                If _parameters Is Nothing Then _parameters = New SqlCeParameterCollection(_inner.Parameters)
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Parameters
            End Get
        End Property

        Public Overrides Sub Cancel()
            _inner.Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing, while SQL Server Compact compiles the command ahead of running it.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return _inner.CreateParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            ' SQLite can't add a constraint to a table that exists, and leaves foreign keys unchecked
            ' unless asked; so a foreign key added afterwards is let go.
            If Regex.IsMatch(CommandText, "^\s*ALTER TABLE .+ ADD CONSTRAINT .+ FOREIGN KEY ", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then Return 0
            TexteSqlite()
            Return SqlCeException.Sur(Function() _inner.ExecuteNonQuery())
        End Function

        Public Overrides Function ExecuteScalar() As Object
            TexteSqlite()
            Return SqlCeException.Sur(Function() _inner.ExecuteScalar())
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            TexteSqlite()
            Return New SqlCeDataReader(SqlCeException.Sur(Function() _inner.ExecuteReader(behavior)))
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As SqlCeConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(connection As SqlCeConnection, inner As SqliteTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            SqlCeException.Sur(Sub() Inner.Commit())
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            _inner = inner
        End Sub

        Public Function AddWithValue(parameterName As String, value As Object) As DbParameter
            Return _inner.AddWithValue(parameterName, value)
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _inner.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _inner.SyncRoot
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            Return _inner.Add(value)
        End Function

        Public Overrides Sub AddRange(values As Array)
            _inner.AddRange(values)
        End Sub

        Public Overrides Sub Clear()
            _inner.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return _inner.Contains(value)
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return _inner.Contains(value)
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            _inner.CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _inner.GetEnumerator()
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return _inner.IndexOf(value)
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return _inner.IndexOf(parameterName)
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _inner.Insert(index, value)
        End Sub

        Public Overrides Sub Remove(value As Object)
            _inner.Remove(value)
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            _inner.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            _inner.RemoveAt(parameterName)
        End Sub

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _inner(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return _inner(parameterName)
        End Function

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _inner(index) = value
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _inner(parameterName) = value
        End Sub
    End Class

    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private ReadOnly _inner As SqliteDataReader

        Friend Sub New(inner As SqliteDataReader)
            _inner = inner
        End Sub

        Public Overrides Function Read() As Boolean
            Return SqlCeException.Sur(Function() _inner.Read())
        End Function

        Public Overrides Function NextResult() As Boolean
            Return SqlCeException.Sur(Function() _inner.NextResult())
        End Function

        Public Overrides Sub Close()
            _inner.Close()
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        ' INTEGER is SQL Server's 32-bit int, and the type SQLite's row id key must be declared with.
        Private Function EstInteger(ordinal As Integer) As Boolean
            Return String.Equals(_inner.GetDataTypeName(ordinal), "INTEGER", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return _inner.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _inner.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _inner.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _inner.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _inner.RecordsAffected
            End Get
        End Property

        Public Overrides Function GetSchemaTable() As DataTable
            Dim t = _inner.GetSchemaTable()
            For i = 0 To t.Rows.Count - 1
                t.Rows(i)("DataType") = GetFieldType(i)
            Next
            Return t
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return _inner.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return _inner.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return _inner.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return _inner.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return _inner.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return _inner.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return _inner.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return If(EstInteger(ordinal), GetType(Integer), _inner.GetFieldType(ordinal))
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return _inner.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return _inner.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return _inner.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return _inner.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return _inner.GetInt64(ordinal)
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _inner.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return _inner.GetOrdinal(name)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return _inner.GetString(ordinal)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim v = _inner.GetValue(ordinal)
            ' For a column declared INTEGER, SQLite's Long comes back as an Integer, as SQL Server
            ' Compact gives its int: 42L gives 42, and a value beyond Int32's range throws
            ' OverflowException.
            Return If(TypeOf v Is Long AndAlso EstInteger(ordinal), CInt(v), v)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return _inner.IsDBNull(ordinal)
        End Function
    End Class

    Public Enum RepairOption
        RecoverCorruptedRows = 2
    End Enum

    ' Compact and Repair both rebuild the base into the new file with SQLite's VACUUM INTO.
    Public Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        ' Called by LINQ to SQL's DataContext.CreateDatabase: SQLite makes the empty file on first open.
        Public Sub CreateDatabase()
            ' An existing file opens without complaint, while SQL Server Compact's CreateDatabase
            ' throws when the file is already there.
            Using cnn As New SqliteConnection(SqlCeConnection.ChaineSqlite(_connectionString, False))
                SqlCeException.Sur(Sub() cnn.Open())
            End Using
        End Sub

        Public Sub Compact(destConnectionString As String)
            SqlCeException.Sur(Sub()
                                   Using cnn As New SqliteConnection(SqlCeConnection.ChaineSqlite(_connectionString, True)), cmd As New SqliteCommand("VACUUM INTO @dest", cnn)
                                       ' Only the destination's Data Source is used; a string
                                       ' without it makes the builder throw, while SQL Server
                                       ' Compact compacts in place when given Nothing.
                                       cmd.Parameters.AddWithValue("@dest", SqlCeConnection.Fichier(destConnectionString))
                                       cnn.Open()
                                       cmd.ExecuteNonQuery()
                                   End Using
                               End Sub)
        End Sub

        Public Sub Repair(destConnectionString As String, options As RepairOption)
            ' The option is not read: repair is the same copy as Compact, with no recovery of
            ' damaged rows.
            Compact(destConnectionString)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeException
        Inherits DbException

        Friend Sub New(inner As SqliteException)
            MyBase.New(inner.Message, inner)
        End Sub

        ''' <summary>
        ''' Only SqliteException becomes SqlCeException, keeping SQLite's message; any other
        ''' exception passes through unchanged.
        ''' </summary>
        Friend Shared Function Sur(Of T)(f As Func(Of T)) As T
            Try
                Return f()
            Catch ex As SqliteException
                Throw New SqlCeException(ex)
            End Try
        End Function

        Friend Shared Sub Sur(f As Action)
            Sur(Function()
                    f()
                    Return True
                End Function)
        End Sub
    End Class

End Namespace
