' STAND-IN for Oracle's ODP.NET client (Oracle.ManagedDataAccess.Client), which no registry serves
' for .NET Framework, and for an Oracle server, which does not run here. It holds only the members
' cBDOracle.vb calls, and hands the real work to PostgreSQL through Npgsql: the connection string
' is an Npgsql one, and ":name" placeholders are Npgsql's too. Oracle-only SQL (DUAL, ALL_TABLES,
' v$version, SYS_CONTEXT) does not run on it.
Imports System.Data
Imports System.Data.Common
Imports Npgsql

Namespace Oracle.ManagedDataAccess.Client

    Public Enum OracleDbType
        Blob = 102
    End Enum

    Public NotInheritable Class OracleConnection
        Inherits DbConnection

        Friend ReadOnly Inner As NpgsqlConnection

        Public Sub New()
            Inner = New NpgsqlConnection()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Inner = New NpgsqlConnection(connectionString)
        End Sub

        Public Shared Sub ClearPool(ByVal connection As OracleConnection)
            NpgsqlConnection.ClearPool(connection.Inner)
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
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' As in ODP.NET, every command on the connection runs inside its open transaction.
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OracleCommand(String.Empty, Me)
        End Function
    End Class

    Public NotInheritable Class OracleCommand
        Inherits DbCommand

        Private ReadOnly pInner As NpgsqlCommand
        Private pConnection As OracleConnection
        Private ReadOnly pParameters As OracleParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OracleConnection)
            pInner = New NpgsqlCommand(commandText)
            pParameters = New OracleParameterCollection(pInner.Parameters)
            DbConnection = connection
        End Sub

        ''' <summary>
        ''' Parameters as cBDOracle adds them, by name and value; the base DbCommand.Parameters is
        ''' the same list.
        ''' </summary>
        Public Shadows ReadOnly Property Parameters As OracleParameterCollection
            Get
                Return pParameters
            End Get
        End Property

        Public Overrides Property CommandText As String
            Get
                Return pInner.CommandText
            End Get
            Set(ByVal value As String)
                pInner.CommandText = value
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return pInner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                pInner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return pInner.CommandType
            End Get
            Set(ByVal value As CommandType)
                pInner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return pInner.DesignTimeVisible
            End Get
            Set(ByVal value As Boolean)
                pInner.DesignTimeVisible = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return pInner.UpdatedRowSource
            End Get
            Set(ByVal value As UpdateRowSource)
                pInner.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return pConnection
            End Get
            Set(ByVal value As DbConnection)
                pConnection = CType(value, OracleConnection)
                pInner.Connection = If(pConnection Is Nothing, Nothing, pConnection.Inner)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return pInner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return pInner.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                pInner.Transaction = CType(value, NpgsqlTransaction)
            End Set
        End Property

        Public Overrides Sub Cancel()
            pInner.Cancel()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return pInner.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return pInner.ExecuteScalar()
        End Function

        Public Overrides Sub Prepare()
            pInner.Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return pInner.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return pInner.ExecuteReader(behavior)
        End Function
    End Class

    Public NotInheritable Class OracleParameterCollection
        Private ReadOnly pInner As NpgsqlParameterCollection

        Friend Sub New(ByVal inner As NpgsqlParameterCollection)
            pInner = inner
        End Sub

        Public Function Add(ByVal parameterName As String, ByVal value As Object) As NpgsqlParameter
            Return pInner.AddWithValue(parameterName, value)
        End Function
    End Class

    Public NotInheritable Class OracleParameter
        Inherits NpgsqlParameter

        ''' <summary>
        ''' Blob, the only type the callers name, is PostgreSQL's bytea.
        ''' </summary>
        Public Sub New(ByVal parameterName As String, ByVal type As OracleDbType)
            MyBase.New(parameterName, NpgsqlTypes.NpgsqlDbType.Bytea)
        End Sub
    End Class

    Public NotInheritable Class OracleDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OracleConnection)
            SelectCommand = New OracleCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommand As OracleCommand)
            Me.SelectCommand = selectCommand
        End Sub
    End Class

    ''' <summary>
    ''' Attached to an adapter as cBDOracle.LeerArchivo does; the reads it serves never generate
    ''' update commands, so parameters take their names and values as given.
    ''' </summary>
    Public NotInheritable Class OracleCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(ByVal adapter As OracleDataAdapter)
            DataAdapter = adapter
        End Sub

        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As System.Data.StatementType, ByVal whereClause As Boolean)
            parameter.SourceColumn = CStr(row(SchemaTableColumn.ColumnName))
        End Sub

        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return ":" & GetParameterName(parameterOrdinal)
        End Function

        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
            ' OracleDataAdapter raises no RowUpdating event, so there is nothing to hook here.
        End Sub
    End Class

End Namespace
