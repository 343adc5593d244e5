' Stand-in for System.Data.SqlClient: SQL Server cannot run here, so every call is handed on to
' MySqlConnector against MariaDB, SQL Server's replacement. Only the members the DAL calls.
' Kept from SQL Server: a Text command that is only a procedure name runs that procedure, a
' procedure parameter that is not sent (or sent as Nothing) is NULL, and a Structured value (a
' DataTable) reaches the procedure as JSON text: an array of its rows, each an object of its columns.
Imports System.Collections.Concurrent
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public NotInheritable Class SqlConnection
        Inherits DbConnection

        Friend ReadOnly Inner As MySqlConnection

        Public Sub New()
            Inner = New MySqlConnection()
        End Sub

        Public Sub New(connectionString As String)
            Me.New()
            Me.ConnectionString = connectionString
        End Sub

        ' SqlClient runs a command on its connection's transaction only when told; MariaDB's
        ' connector is told to use the connection's own transaction always.
        Public Overrides Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Inner.ConnectionString = New MySqlConnectionStringBuilder(value) With {.IgnoreCommandTransaction = True}.ConnectionString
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

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Shadows Function BeginTransaction() As SqlTransaction
            Return New SqlTransaction(Me, Inner.BeginTransaction())
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return New SqlTransaction(Me, Inner.BeginTransaction(isolationLevel))
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCommand() With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public NotInheritable Class SqlTransaction
        Inherits DbTransaction

        Friend ReadOnly Inner As MySqlTransaction
        Private ReadOnly _connection As SqlConnection

        Friend Sub New(connection As SqlConnection, inner As MySqlTransaction)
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
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public NotInheritable Class SqlParameter
        Inherits DbParameter

        Public Sub New()
        End Sub

        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub

        Public Sub New(parameterName As String, dbType As SqlDbType)
            Me.ParameterName = parameterName
            SqlDbType = dbType
        End Sub

        Public Sub New(parameterName As String, dbType As SqlDbType, size As Integer)
            Me.New(parameterName, dbType)
            Me.Size = size
        End Sub

        ''' <summary>
        ''' SqlDbType and DbType are independent fields here. Like Size, neither one reaches
        ''' MariaDB, because Build copies only the name, value and direction. In SqlClient, setting
        ''' either one sets the other, and an unset type is inferred from Value.
        ''' </summary>
        Public Property SqlDbType As SqlDbType = SqlDbType.NVarChar
        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
            ' In SqlClient, resetting makes the type follow Value again; this stub only sets
            ' DbType back to String.
            DbType = DbType.String
        End Sub

        ''' <summary>The value as MariaDB's connector takes it.</summary>
        Friend Function ValueForMariaDB() As Object
            ' A Value of Nothing is sent as NULL here. SqlClient treats it as not supplied, so the
            ' procedure's default applies, or the call fails when there is no default.
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Char Then Return Value.ToString()
            If TypeOf Value Is DataTable Then
                Dim t = CType(Value, DataTable)
                Return Text.Json.JsonSerializer.Serialize(t.Rows.Cast(Of DataRow).Select(
                    Function(r) t.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) If(r.IsNull(c), Nothing, r(c)))))
            End If
            Return Value
        End Function
    End Class

    Public NotInheritable Class SqlParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of SqlParameter)

        Public Overloads Function Add(parameter As SqlParameter) As SqlParameter
            _items.Add(parameter)
            Return parameter
        End Function

        Public Overloads Function Add(parameterName As String, dbType As SqlDbType) As SqlParameter
            Return Add(New SqlParameter(parameterName, dbType))
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            Return Add(New SqlParameter(parameterName, value))
        End Function

        Public Overrides Function Add(value As Object) As Integer
            _items.Add(CType(value, SqlParameter))
            Return _items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return _items.Contains(TryCast(value, SqlParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return _items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return _items.IndexOf(TryCast(value, SqlParameter))
        End Function

        ''' <summary>Names match with or without the @, ignoring case.</summary>
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return _items.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _items.Insert(index, CType(value, SqlParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            _items.Remove(CType(value, SqlParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _items(index) = CType(value, SqlParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _items(IndexOf(parameterName)) = CType(value, SqlParameter)
        End Sub

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property
    End Class

    Public NotInheritable Class SqlCommand
        Inherits DbCommand

        Private Shared ReadOnly ProcedureName As New Regex("^\s*\[?(dbo\]?\.\[?)?(?<name>\w+)\]?\s*$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly ParameterNames As New ConcurrentDictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Sub New(commandText As String, connection As SqlConnection)
            Me.New(commandText)
            Me.Connection = connection
        End Sub

        Public Sub New(commandText As String, connection As SqlConnection, transaction As SqlTransaction)
            Me.New(commandText, connection)
            Me.Transaction = transaction
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As SqlConnection
        Public Shadows Property Transaction As SqlTransaction

        Public Shadows ReadOnly Property Parameters As SqlParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, SqlConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Transaction
            End Get
            Set(value As DbTransaction)
                Transaction = CType(value, SqlTransaction)
            End Set
        End Property

        ''' <summary>
        ''' Cancel does nothing in this stub, while SqlClient's Cancel tries to stop a running
        ''' command on the server.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Prepare does nothing in this stub, while SqlClient's Prepare creates a prepared version
        ''' of the command on the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using c = Build()
                ExecuteNonQuery = c.ExecuteNonQuery()
                CopyOutputs(c)
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using c = Build()
                ExecuteScalar = c.ExecuteScalar()
                CopyOutputs(c)
            End Using
        End Function

        ''' <summary>
        ''' The reader returned here has only Read, the two indexers and Dispose. SqlClient's
        ''' SqlDataReader derives from DbDataReader and also offers typed getters, FieldCount,
        ''' HasRows, NextResult and Close.
        ''' </summary>
        Public Shadows Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(ExecuteDbDataReader(CommandBehavior.Default))
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim c = Build()
            ' When any parameter is output or return, the whole result is buffered before
            ' returning. Those values are therefore set at once, and under CloseConnection the
            ' connection is already closed. SqlClient streams the rows and sets output values only
            ' when its reader is closed.
            If Not _parameters.Cast(Of SqlParameter).Any(Function(p) p.Direction <> ParameterDirection.Input) Then Return c.ExecuteReader(behavior)
            ' Output values arrive once every row is read: read them all first.
            Dim ds As New DataSet
            Using da As New MySqlDataAdapter(c)
                da.Fill(ds)
                CopyOutputs(c)
            End Using
            c.Dispose()
            If behavior.HasFlag(CommandBehavior.CloseConnection) Then Connection.Close()
            Return ds.CreateDataReader()
        End Function

        ''' <summary>The names, without @, of a procedure's parameters, in their order.</summary>
        Friend Shared Function ProcedureParameters(connection As MySqlConnection, procedure As String) As List(Of String)
            Return ParameterNames.GetOrAdd(connection.Database & "." & procedure,
                Function(key)
                    Dim names As New List(Of String)
                    Using c As New MySqlCommand("SELECT PARAMETER_NAME FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name AND ROUTINE_TYPE = 'PROCEDURE' AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", connection)
                        c.Parameters.AddWithValue("@name", procedure)
                        Using r = c.ExecuteReader()
                            While r.Read()
                                names.Add(r.GetString(0))
                            End While
                        End Using
                    End Using
                    Return names
                End Function)
        End Function

        Private Function Build() As MySqlCommand
            ' A command with no Connection fails here with NullReferenceException, where SqlClient
            ' throws InvalidOperationException. The Transaction property is never passed on to the
            ' MariaDB command.
            Dim c As New MySqlCommand(CommandText, Connection.Inner) With {.CommandTimeout = CommandTimeout, .CommandType = CommandType}
            Dim m = ProcedureName.Match(CommandText)
            If m.Success AndAlso CommandType <> CommandType.TableDirect Then
                c.CommandType = CommandType.StoredProcedure
                c.CommandText = m.Groups("name").Value
            End If
            For Each p As SqlParameter In _parameters
                c.Parameters.Add(New MySqlParameter(p.ParameterName.TrimStart("@"c), p.ValueForMariaDB()) With {.Direction = p.Direction})
            Next
            If c.CommandType = CommandType.StoredProcedure Then
                For Each name In ProcedureParameters(Connection.Inner, c.CommandText)
                    ' Procedure parameters that the caller did not add are sent as NULL, with the
                    ' names cached per database and procedure for the life of the process. SQL
                    ' Server instead uses the default for a missing parameter that has one, and
                    ' raises an error for one that has none.
                    If Not c.Parameters.Contains(name) Then c.Parameters.AddWithValue(name, DBNull.Value)
                Next
            End If
            Return c
        End Function

        Private Sub CopyOutputs(c As MySqlCommand)
            For Each p As SqlParameter In _parameters
                If p.Direction <> ParameterDirection.Input Then p.Value = c.Parameters(p.ParameterName.TrimStart("@"c)).Value
            Next
        End Sub
    End Class

    ''' <summary>The rows of SqlCommand.ExecuteReader, read one by one.</summary>
    Public NotInheritable Class SqlDataReader
        Implements IDisposable

        Private ReadOnly Inner As DbDataReader

        Friend Sub New(inner As DbDataReader)
            Me.Inner = inner
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Inner(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Inner(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public NotInheritable Class SqlDataAdapter
        Inherits DbDataAdapter

        Public Sub New(selectCommand As SqlCommand)
            MyBase.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            Me.New(New SqlCommand(selectCommandText, selectConnection))
        End Sub

        Public Shadows Property SelectCommand As SqlCommand
            Get
                Return CType(MyBase.SelectCommand, SqlCommand)
            End Get
            Set(value As SqlCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

End Namespace
