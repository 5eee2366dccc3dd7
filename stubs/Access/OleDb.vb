' Stand-in for the Access database engine (System.Data.OleDb with the ACE provider), compiled into
' OHCompare off Windows only. A database file is an SQLite file under the name the code gives it;
' the work is handed to Mono.Data.Sqlite. Only the members that OHCompare calls are here.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnectionStringBuilder
        Inherits DbConnectionStringBuilder
    End Class

    Public Class OleDbConnection
        Inherits DbConnection

        Friend ReadOnly Sqlite As New SqliteConnection
        Public Overrides Property ConnectionString As String

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        ' Data Source is the file; Mode=Read opens it read-only. Provider, Persist Security Info,
        ' Jet OLEDB:System Database and User ID are accepted and need nothing here.
        Private Function Setting(Key As String) As String
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Return If(b.ContainsKey(Key), CStr(b(Key)), "")
        End Function

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Setting("Data Source")
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' Gives SQLite's version string, not the Access provider's version that
                ' System.Data.OleDb reports.
                Return Sqlite.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Overrides Sub Open()
            Dim b As New DbConnectionStringBuilder
            b("Data Source") = DataSource
            b("FailIfMissing") = True
            ' Only a Mode of exactly Read opens read-only here, so a combined value such as
            ' Read|Share Deny Write opens read-write, though the ACE provider would open it
            ' read-only.
            b("Read Only") = String.Equals(Setting("Mode"), "Read", StringComparison.OrdinalIgnoreCase)
            Sqlite.ConnectionString = b.ConnectionString
            Sqlite.Open()
            ' Jet's catalog of the user tables, filled from SQLite's own as the connection opens.
            Using cmd As New SqliteCommand("CREATE TEMP TABLE MSysObjects (Id INTEGER PRIMARY KEY, Name TEXT, Type INTEGER, Flags INTEGER); " &
                    "INSERT INTO MSysObjects (Name, Type, Flags) SELECT name, 1, 0 FROM sqlite_master " &
                    "WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\'", Sqlite)
                ' The list is taken once, at Open, and holds only user tables, each as Type 1 with
                ' Flags 0. Tables made later are missing until the connection reopens, while
                ' Access's MSysObjects stays current and also lists queries.
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Overrides Sub Close()
            Sqlite.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return Sqlite.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("", Me)
        End Function
    End Class

    Public Class OleDbCommand
        Inherits DbCommand

        Private ReadOnly mParameters As New OleDbParameterCollection
        Public Overrides Property CommandText As String
        ''' <summary>
        ''' Defaults to 0 and is never applied to SQLite, whereas OleDbCommand's default is 30
        ''' seconds.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        ''' <summary>
        ''' ToSqlite never reads this, so StoredProcedure or TableDirect still runs CommandText as
        ''' plain SQL, unlike System.Data.OleDb.
        ''' </summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        ''' <summary>
        ''' Stored but not handed to SQLite, whereas System.Data.OleDb throws when the connection
        ''' has a pending transaction that the command isn't given.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction

        Public Sub New(CommandText As String, Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        ' The SQL goes to SQLite as written, but for Jet's @@IDENTITY: the connection's last insert.
        Private Function ToSqlite() As SqliteCommand
            Dim sql As String = CommandText
            If String.Equals(Trim(sql), "SELECT @@IDENTITY", StringComparison.OrdinalIgnoreCase) Then sql = "SELECT last_insert_rowid()"
            Dim cmd As New SqliteCommand(sql, CType(Connection, OleDbConnection).Sqlite)
            For Each p As OleDbParameter In mParameters
                cmd.Parameters.Add(New SqliteParameter(p.DbType, p.Value))
            Next
            Return cmd
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader(behavior))
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return ToSqlite().ExecuteScalar()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter
        End Function

        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing, while OleDbCommand.Prepare asks the provider to prepare the command and
        ''' throws if the connection isn't open.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub
    End Class

    Public Enum OleDbType
        [Date] = 7
    End Enum

    Public Class OleDbParameter
        Inherits DbParameter

        ''' <summary>
        ''' Starts as AnsiString and never follows Value, and ToSqlite sends it as it is.
        ''' OleDbParameter infers its type from Value until one is set.
        ''' </summary>
        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        ' OleDbType.Date is a date and time value.
        Public WriteOnly Property OleDbType As OleDbType
            Set(value As OleDbType)
                ' The value given is ignored and can't be read back, so every set gives DateTime,
                ' where OleDbParameter maps each OleDbType to its own DbType.
                DbType = DbType.DateTime
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            ' Fixes String, while OleDbParameter.ResetDbType lets the type be inferred from Value
            ' again.
            DbType = DbType.String
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly Items As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return Items
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            ' Nothing and a parameter already in a collection are taken here, while
            ' OleDbParameterCollection throws for both.
            Items.Add(value)
            Return Items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            Items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return Items.Contains(value)
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(Items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return Items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return Items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            ' An unknown name makes IndexOf give -1, so List throws ArgumentOutOfRangeException,
            ' where OleDbParameterCollection throws IndexOutOfRangeException.
            Return Items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return Items.IndexOf(value)
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return Items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            Items.Insert(index, value)
        End Sub

        Public Overrides Sub Remove(value As Object)
            Items.Remove(value)
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            Items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            Items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            Items(index) = value
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            Items(IndexOf(parameterName)) = value
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdated(sender As Object, e As OleDbRowUpdatedEventArgs)

        Public Sub New(SelectCommandText As String, SelectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(SelectCommandText, SelectConnection)
        End Sub

        Protected Overrides Function CreateRowUpdatedEvent(dataRow As DataRow, command As IDbCommand, statementType As StatementType, tableMapping As DataTableMapping) As RowUpdatedEventArgs
            Return New OleDbRowUpdatedEventArgs(dataRow, command, statementType, tableMapping)
        End Function

        Protected Overrides Sub OnRowUpdated(value As RowUpdatedEventArgs)
            RaiseEvent RowUpdated(Me, value)
        End Sub
    End Class

    Public Class OleDbRowUpdatedEventArgs
        Inherits RowUpdatedEventArgs

        Public Sub New(dataRow As DataRow, command As IDbCommand, statementType As StatementType, tableMapping As DataTableMapping)
            MyBase.New(dataRow, command, statementType, tableMapping)
        End Sub
    End Class

    ' Reads through SQLite's reader, which also gives the key information for FillSchema.
    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly R As SqliteDataReader

        Friend Sub New(Reader As SqliteDataReader)
            R = Reader
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return R.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return R.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return R.RecordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return R(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return R(name)
            End Get
        End Property

        Public Overrides Sub Close()
            R.Close()
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Return R.GetSchemaTable()
        End Function

        Public Overrides Function Read() As Boolean
            Return R.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return R.NextResult()
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return R.GetEnumerator()
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return R.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return R.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return R.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return R.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return R.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Return R.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return R.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return R.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return R.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return R.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return R.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return R.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return R.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return R.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return R.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return R.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return R.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return R.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return R.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return R.GetInt64(ordinal)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return R.GetString(ordinal)
        End Function
    End Class

End Namespace
