' STAND-IN, not SQL Anywhere's provider: no registry serves iAnywhere.Data.AsaClient, so this small
' library answers its members that Tiger calls and hands the real work to SQLite through
' Mono.Data.Sqlite. The connection string is SQLite's ("Data Source=FILE"). Parameters bind by
' position to the "?" marks, and "@@identity" reads SQLite's last_insert_rowid() on that connection.
Namespace iAnywhere.Data.AsaClient

    Public Enum AsaDbType
        BigInt
        Bit
        Float
        Image
        [Integer]
        LongBinary
        Money
        Numeric
        Real
        SmallInt
        Text
        TimeStamp
        TinyInt
        VarChar
    End Enum

    ''' <summary>
    ''' What the stand-in throws when SQLite reports an error, with SQLite's message.
    ''' </summary>
    Public NotInheritable Class AsaException
        Inherits DbException
        Friend Sub New(ByVal inner As SqliteException)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Public NotInheritable Class AsaConnection
        Inherits DbConnection
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New SqliteConnection(connectionString)
        End Sub
        Public Overrides Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                Inner.ConnectionString = value
            End Set
        End Property
        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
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
        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub
        Public Overrides Sub Open()
            Try
                Inner.Open()
            Catch ex As SqliteException
                Throw New AsaException(ex)
            End Try
        End Sub
        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Public Shadows Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As AsaTransaction
            Return CType(BeginDbTransaction(isolationLevel), AsaTransaction)
        End Function
        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Try
                Return New AsaTransaction(Me, Inner.BeginTransaction(isolationLevel))
            Catch ex As SqliteException
                Throw New AsaException(ex)
            End Try
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New AsaCommand(String.Empty, Me)
        End Function
    End Class

    Public NotInheritable Class AsaTransaction
        Inherits DbTransaction
        Private ReadOnly _connection As AsaConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal connection As AsaConnection, ByVal inner As SqliteTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub
        ''' <summary>
        ''' Nothing once committed or rolled back.
        ''' </summary>
        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                If Inner.Connection Is Nothing Then Return Nothing
                Return _connection
            End Get
        End Property
        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property
        Public Overrides Sub Commit()
            Try
                Inner.Commit()
            Catch ex As SqliteException
                Throw New AsaException(ex)
            End Try
        End Sub
        Public Overrides Sub Rollback()
            Try
                Inner.Rollback()
            Catch ex As SqliteException
                Throw New AsaException(ex)
            End Try
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public NotInheritable Class AsaCommand
        Inherits DbCommand
        Private ReadOnly _parameters As New AsaParameterCollection
        Private _connection As AsaConnection
        Private _transaction As AsaTransaction

        Public Sub New(ByVal commandText As String)
            Me.CommandText = commandText
        End Sub
        Public Sub New(ByVal commandText As String, ByVal connection As AsaConnection)
            Me.New(commandText)
            _connection = connection
        End Sub
        Public Sub New(ByVal commandText As String, ByVal connection As AsaConnection, ByVal transaction As AsaTransaction)
            Me.New(commandText, connection)
            _transaction = transaction
        End Sub

        Public Overrides Property CommandText As String
        ''' <summary>
        ''' CommandTimeout is stored but never passed to SQLite in this stub, so a statement is
        ''' never cut off by it, as it would be with the real provider.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As DbConnection)
                _connection = CType(value, AsaConnection)
            End Set
        End Property
        ''' <summary>
        ''' A transaction already committed or rolled back reads as Nothing.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                If _transaction IsNot Nothing AndAlso _transaction.Connection Is Nothing Then _transaction = Nothing
                Return _transaction
            End Get
            Set(ByVal value As DbTransaction)
                _transaction = CType(value, AsaTransaction)
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Cancel does nothing in this stub, while the real provider's command tries to cancel a
        ''' statement that is running.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub
        ''' <summary>
        ''' Prepare does nothing in this stub, unlike the real provider, which prepares the
        ''' statement on the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New AsaParameter
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function
        Public Overrides Function ExecuteScalar() As Object
            Return Run(Function(c) c.ExecuteScalar())
        End Function
        Public Shadows Function ExecuteReader() As AsaDataReader
            Return New AsaDataReader(ExecuteDbDataReader(CommandBehavior.Default))
        End Function
        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return Run(Of DbDataReader)(Function(c) c.ExecuteReader(behavior))
        End Function

        ''' <summary>
        ''' Runs the text on SQLite, on this connection and transaction, with the parameters bound in
        ''' order to the "?" marks.
        ''' </summary>
        Private Function Run(Of T)(ByVal work As Func(Of SqliteCommand, T)) As T
            Dim sql As String = Regex.Replace(CommandText, "@@identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
            Dim c As New SqliteCommand(sql, _connection.Inner)
            If Transaction IsNot Nothing Then c.Transaction = _transaction.Inner
            ' Only each parameter's Value is copied. Its name, AsaDbType, Direction and Size are
            ' ignored in this stub, so output parameters never get a value back, unlike the real
            ' provider.
            For Each p As AsaParameter In _parameters
                c.Parameters.Add(New SqliteParameter With {.Value = p.Value})
            Next
            Try
                Return work(c)
            Catch ex As SqliteException
                Throw New AsaException(ex)
            End Try
        End Function
    End Class

    Public NotInheritable Class AsaParameter
        Inherits DbParameter
        Public Property AsaDbType As AsaDbType
        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = String.Empty
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = String.Empty
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    ''' <summary>
    ''' Names are matched exactly.
    ''' </summary>
    Public NotInheritable Class AsaParameterCollection
        Inherits DbParameterCollection
        Private ReadOnly _list As New List(Of AsaParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return CType(_list, ICollection).SyncRoot
            End Get
        End Property
        Public Overrides Function Add(ByVal value As Object) As Integer
            _list.Add(CType(value, AsaParameter))
            Return _list.Count - 1
        End Function
        Public Overrides Sub AddRange(ByVal values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub
        Public Overrides Sub Clear()
            _list.Clear()
        End Sub
        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(_list, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return _list.GetEnumerator()
        End Function
        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return _list(index)
        End Function
        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return _list(IndexOf(parameterName))
        End Function
        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return _list.IndexOf(TryCast(value, AsaParameter))
        End Function
        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return _list.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function
        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            _list.Insert(index, CType(value, AsaParameter))
        End Sub
        Public Overrides Sub Remove(ByVal value As Object)
            _list.Remove(CType(value, AsaParameter))
        End Sub
        Public Overrides Sub RemoveAt(ByVal index As Integer)
            _list.RemoveAt(index)
        End Sub
        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            _list.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            _list(index) = CType(value, AsaParameter)
        End Sub
        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            _list(IndexOf(parameterName)) = CType(value, AsaParameter)
        End Sub
    End Class

    ''' <summary>
    ''' This reader only offers GetSchemaTable and does not derive from DbDataReader, unlike the
    ''' real provider's reader, which also reads rows.
    ''' </summary>
    Public NotInheritable Class AsaDataReader
        Private ReadOnly _inner As DbDataReader
        Friend Sub New(ByVal inner As DbDataReader)
            _inner = inner
        End Sub
        ''' <summary>
        ''' SQLite's schema table: ColumnName in column 0, then DataType among the others.
        ''' </summary>
        Public Function GetSchemaTable() As DataTable
            Return _inner.GetSchemaTable()
        End Function
    End Class

    Public NotInheritable Class AsaRowUpdatedEventArgs
        Inherits RowUpdatedEventArgs
        Public Sub New(ByVal row As DataRow, ByVal command As IDbCommand, ByVal statementType As StatementType, ByVal tableMapping As DataTableMapping)
            MyBase.New(row, command, statementType, tableMapping)
        End Sub
    End Class

    Public NotInheritable Class AsaDataAdapter
        Inherits DbDataAdapter
        Public Event RowUpdated(ByVal sender As Object, ByVal e As AsaRowUpdatedEventArgs)
        ''' <summary>
        ''' Lets AsaCommandBuilder hand its commands to each row before it is saved.
        ''' </summary>
        Friend Event RowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As AsaConnection)
            SelectCommand = New AsaCommand(selectCommandText, selectConnection)
        End Sub
        Protected Overrides Function CreateRowUpdatedEvent(ByVal dataRow As DataRow, ByVal command As IDbCommand, ByVal statementType As StatementType, ByVal tableMapping As DataTableMapping) As RowUpdatedEventArgs
            Return New AsaRowUpdatedEventArgs(dataRow, command, statementType, tableMapping)
        End Function
        Protected Overrides Sub OnRowUpdated(ByVal value As RowUpdatedEventArgs)
            RaiseEvent RowUpdated(Me, CType(value, AsaRowUpdatedEventArgs))
        End Sub
        Protected Overrides Sub OnRowUpdating(ByVal value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    ''' <summary>
    ''' Builds the insert, update and delete commands from the adapter's select, through SQLite's key
    ''' information; autoincrement columns stay out of the insert.
    ''' </summary>
    Public NotInheritable Class AsaCommandBuilder
        Inherits DbCommandBuilder
        Public Sub New(ByVal adapter As AsaDataAdapter)
            DataAdapter = adapter
        End Sub
        ''' <summary>
        ''' ApplyParameterInfo leaves each parameter as it is in this stub. The real command builder
        ''' sets the provider type from the column schema here.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal datarow As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
        End Sub
        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function
        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return parameterName
        End Function
        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "?"
        End Function
        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
            If adapter Is DataAdapter Then
                RemoveHandler CType(adapter, AsaDataAdapter).RowUpdating, AddressOf OnRowUpdating
            Else
                AddHandler CType(adapter, AsaDataAdapter).RowUpdating, AddressOf OnRowUpdating
            End If
        End Sub
        Private Sub OnRowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub
    End Class
End Namespace
