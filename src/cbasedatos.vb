' Base class for a database connection: queries, commands, stored-procedure calls and binary-field
' transfers all go through provider factory methods that subclasses override for each engine.
' GetApropiateBDObject picks the subclass from the connection type, while
' GetApropiateQueryGenerator picks a query generator from the separate database type, so the two
' choices are made independently. AbrirSelect, AbrirSelectEnDataSet_ and EjecutarComando follow
' one sequence: add a debug entry when debug is set, clear m_exception, and build the command on
' mdbconnection inside either a private read-committed transaction or the one from
' TransaccionEnCurso. They then clamp the timeout, bind the parameter dictionary, run, and store
' the elapsed milliseconds. Errors go to TrataExcepcion, which rethrows only while
' lanzarexcepciones is True; otherwise callers get Nothing, False or 0. The base factories return
' Nothing and Abrir returns False, so opening and querying depend on a subclass overriding them.
Imports System.IO
Imports System.Data.Common

''' <summary>
''' The connection and transaction fields are NonSerialized, so a deserialized copy starts with no
''' connection: Estado reports Closed and Conectado is False until a subclass opens a new one.
''' </summary>
<Serializable()> _
Public Class cbasedatos

    ''' <summary>
    ''' These engine names are plain strings; the factory methods below switch on the
    ''' enumtipoconexion and enumtipoBaseDeDatos values instead.
    ''' </summary>
    Public Const SQLSERVER As String = "sql server"
    Public Const ORACLE As String = "oracle"
    Public Const POSTGRESQL As String = "postgresql"
    ''' <summary>
    ''' Upper bound, in seconds, for every timeout passed to the query and file methods. A request
    ''' of 10000 is cut to 7200, while 0 or a negative value leaves the command's own default
    ''' timeout in place.
    ''' </summary>
    Public Const max_timeout As Int32 = 7200


    ''' <summary>
    ''' Chooses the subclass from the connection type: ODBC gets its own class whatever engine sits
    ''' behind it, and any unlisted type falls back to the SQL Server class. The new object only
    ''' stores the connection string; nothing is opened here.
    ''' </summary>
    Public Shared Function GetApropiateBDObject(ByVal aCadena As cConexionString) As cbasedatos

        Select Case aCadena.TipoConnexion
            Case enumtipoconexion.sqlserver
                Return New cBDSqlServer(aCadena)
            Case enumtipoconexion.oracle
                Return New cBDOracle(aCadena)
            Case enumtipoconexion.PostgreSQL
                Return New cBDPgSQL(aCadena)
            Case enumtipoconexion.odbc
                Return New cBaseDatosODBC(aCadena)
            Case Else
                Return New cBDSqlServer(aCadena)
        End Select


    End Function

    ''' <summary>
    ''' Each read builds a new generator bound to this connection, so two reads never share query
    ''' state.
    ''' </summary>
    Public ReadOnly Property NewSQLEjecutor() As cQueryGen
        Get
            Return GetApropiateQueryGenerator()
        End Get
    End Property

    ''' <summary>
    ''' Only stores the descriptor; the connection object is created and opened later by the
    ''' subclass's Abrir.
    ''' </summary>
    Public Sub New(ByVal acadenaconexion As cConexionString)
        m_cadenaconexion = acadenaconexion
    End Sub

    ''' <summary>
    ''' Shared by TipoConexion, StrConnectionString and the query-generator factory, which reads its
    ''' TipoBD. The StrConnectionString setter dereferences it, so it must not be Nothing when that
    ''' setter runs.
    ''' </summary>
    Protected m_cadenaconexion As cConexionString
    ''' <summary>
    ''' Live provider connection used to begin ForzarRollback transactions; it is Nothing until a
    ''' subclass assigns it, and Estado, DataBaseName and StrConnectionString handle that case.
    ''' </summary>
    <NonSerialized()> Friend WithEvents mdbconnection As DbConnection
    ''' <summary>
    ''' Last error seen by TrataExcepcion; the main query methods reset it to Nothing on entry, so
    ''' HayError describes the most recent of those calls.
    ''' </summary>
    Protected m_exception As Exception = Nothing
    ''' <summary>
    ''' When True, TrataExcepcion rethrows after storing the error; when False, failures surface
    ''' only as Nothing, False or 0 plus HayError and ultimoerror.
    ''' </summary>
    Protected m_lazarexcepciones As Boolean = True

    ''' <summary>
    ''' Marks this object as the log database; with it set, EjecutarComandoLOG skips the call
    ''' entirely, and its function form returns 0.
    ''' </summary>
    Protected m_soybdlog As Boolean = False


    Protected m_Version As String = Nothing
    Protected m_SchemaName As String = Nothing
    Protected m_BDName As String = Nothing


    'transactions
    <NonSerialized()> Friend WithEvents mTransaction As DbTransaction = Nothing
    ''' <summary>
    ''' Transaction nesting state for subclasses; the base class never reads or changes these, and
    ''' after deserialization they are back at 0 and False.
    ''' </summary>
    <NonSerialized()> Protected mTransactionCount As Integer = 0
    <NonSerialized()> Protected mTransactionRollbackPendiente As Boolean = False

    ''' <summary>
    ''' When assigned, every AbrirSelect, AbrirSelectEnDataSet_, EjecutarComando and EjecutarPA call
    ''' adds an entry holding the SQL, its parameters, the elapsed milliseconds and any error
    ''' message.
    ''' </summary>
    Public debug As cDebugBd = Nothing


    'This variable sets the interface so that the select hits do not generate a share lock on 
    'SQl Server tables. This ensures that a select is not blocked while another process is 
    'updating the same table data.
    Public IsolationLevelNoLock As Boolean = False

    ''' <summary>
    ''' Enables the trailing-zero convention for binary fields: GuardarArchivo then appends one zero
    ''' byte, and LeerArchivo strips a final zero byte.
    ''' </summary>
    Protected pTratamientoDeFicherosAntiguo As Boolean = False


    Public Property lanzarexcepciones() As Boolean
        Get
            Return m_lazarexcepciones
        End Get
        Set(ByVal value As Boolean)
            m_lazarexcepciones = value
        End Set
    End Property

    ''' <summary>
    ''' Debug mode is simply whether a debug collector has been assigned; there is no separate
    ''' switch.
    ''' </summary>
    Public ReadOnly Property EnModoDebug() As Boolean
        Get
            Return (Not (debug Is Nothing))
        End Get
    End Property


    Public ReadOnly Property exception() As Exception
        Get
            Return m_exception
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no error is stored, so it can be
    ''' concatenated directly.
    ''' </summary>
    Public ReadOnly Property ultimoerror() As String
        Get
            If m_exception Is Nothing Then Return ""
            Return m_exception.Message
        End Get
    End Property

    Public ReadOnly Property HayError() As Boolean
        Get
            Return (Not (m_exception Is Nothing))
        End Get
    End Property

    ''' <summary>
    ''' Central error path for the class. The exception is stored first, so even when it is
    ''' rethrown, HayError and ultimoerror still report it afterwards.
    ''' </summary>
    Protected Sub TrataExcepcion(ByVal Ex As Exception)

        m_exception = Ex
        If m_lazarexcepciones = True Then
            Throw m_exception
        End If
    End Sub


    ''' <summary>
    ''' Reports _SinConexion when no connection descriptor was supplied, instead of failing.
    ''' </summary>
    Public ReadOnly Property TipoConexion() As enumtipoconexion
        Get
            If m_cadenaconexion Is Nothing Then Return enumtipoconexion._SinConexion
            Return m_cadenaconexion.TipoConnexion
        End Get
    End Property

    ''' <summary>
    ''' The getter reads the live connection, so it returns an empty string before a subclass
    ''' creates one even though m_cadenaconexion holds a value.
    ''' </summary>
    Public Property StrConnectionString() As String
        Get
            If (mdbconnection Is Nothing) Then Return String.Empty Else Return mdbconnection.ConnectionString
        End Get
        Set(ByVal value As String)
            ' Rebuilds the descriptor from the raw text in the plan style while keeping the
            ' current connection and database types, then pushes it to any existing connection
            ' object.
            m_cadenaconexion = New cConexionString(value, eEstilocadenadeconexion.plan, m_cadenaconexion.TipoConnexion, m_cadenaconexion.TipoBD)
            If Not (mdbconnection Is Nothing) Then
                mdbconnection.ConnectionString = m_cadenaconexion.ToString
            End If
        End Set
    End Property

    Public ReadOnly Property ConnectionString() As cConexionString
        Get
            Return m_cadenaconexion
        End Get
    End Property

    Public ReadOnly Property DataBaseName() As String
        Get
            If (mdbconnection Is Nothing) Then Return String.Empty Else Return mdbconnection.Database
        End Get
    End Property

    ''' <summary>
    ''' Treats a missing connection as Closed, so Conectado and Cerrar work before any Abrir.
    ''' </summary>
    Public ReadOnly Property Estado() As ConnectionState
        Get
            If mdbconnection Is Nothing Then Return ConnectionState.Closed Else Return mdbconnection.State
        End Get
    End Property

    Public ReadOnly Property Conectado() As Boolean
        Get
            Return (Estado = ConnectionState.Open)
        End Get
    End Property

    Public Overridable Property TratamientoDeFicherosAntiguo() As Boolean
        Get
            Return pTratamientoDeFicherosAntiguo
        End Get
        Set(ByVal value As Boolean)
            pTratamientoDeFicherosAntiguo = value
        End Set
    End Property

    ''' <summary>
    ''' The base implementation opens nothing and returns False; each engine subclass supplies the
    ''' real open logic.
    ''' </summary>
    Public Overridable Function Abrir(ByRef Conexion As System.Data.Common.DbConnection) As Boolean

        Try
            Abrir = False
        Catch ex As Exception
            TrataExcepcion(ex)
            Abrir = False
            Return Abrir
        End Try

    End Function

    Public Overridable Function Abrir() As Boolean

        Try
            Abrir = False
        Catch ex As Exception
            TrataExcepcion(ex)
            Abrir = False
            Return Abrir
        End Try

    End Function

    ''' <summary>
    ''' Routes any error from the overridden Abrir through TrataExcepcion, so with lanzarexcepciones
    ''' False a failed reopen returns False instead of throwing.
    ''' </summary>
    Public Function ReAbrir() As Boolean
        Try
            Return Abrir()
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Supplies the separate connection used by EjecutarComandoLOG and NewQueryGeneratorLOG; the
    ''' base returns Nothing, so those paths need a subclass override.
    ''' </summary>
    Protected Overridable ReadOnly Property AbrirBaseDeDatosParaLogs() As cbasedatos
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Closes only an open connection, then clears the pool when ClearPoolOnClose is set; in the
    ''' base class ClearPool does nothing.
    ''' </summary>
    Public Sub Cerrar()

        If Me.Estado = ConnectionState.Open Then
            mdbconnection.Close()
        End If
        If Me.ClearPoolOnClose Then Me.ClearPool()

    End Sub

    ''' <summary>
    ''' These overloads close a connection the caller owns and leave this object's own connection
    ''' untouched.
    ''' </summary>
    Public Sub Cerrar(ByRef Conexion As DbConnection)

        If Conexion.State = ConnectionState.Open Then Conexion.Close()

    End Sub

    Public Sub Cerrar(ByRef Conexion As System.Data.OleDb.OleDbConnection)

        If Conexion.State = ConnectionState.Open Then Conexion.Close()

    End Sub

    Public Sub Cerrar(ByRef Conexion As System.Data.Odbc.OdbcConnection)

        If Conexion.State = ConnectionState.Open Then Conexion.Close()

    End Sub
    ''' <summary>
    ''' Defaults to True, so every Cerrar also asks the subclass to clear its provider's connection
    ''' pool.
    ''' </summary>
    Public ClearPoolOnClose As Boolean = True
    Public Overridable Sub ClearPool()

    End Sub

    ''' <summary>
    ''' Largest value an integer column can hold on this engine, returned as Long so subclasses can
    ''' report wider ranges.
    ''' </summary>
    Public Overridable Function MaxIntValue() As Long
        Return Int32.MaxValue
    End Function


    'metodos generadores de objetos adaptados a la BD
    Protected Overridable Function GetApropiateDataAdapter(Optional ByVal TxtSql As String = "") As System.Data.Common.DbDataAdapter
        ' With no adapter, AbrirSelect and AbrirSelectEnDataSet_ return Nothing without raising an
        ' error.
        Return Nothing
    End Function


    Protected Overridable Function GetApropiateDataAdapter(ByVal aDBComand As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        Return Nothing
    End Function


    'metodos generadores de objetos adaptados a la BD
    Public Overridable Function GetApropiateCommand(ByVal TxtSql As String, Optional ByVal Transaction As System.Data.Common.DbTransaction = Nothing) As System.Data.Common.DbCommand
        ' With no command, EjecutarComando returns 0 and EjecutarEscalar returns False without
        ' raising.
        Return Nothing
    End Function

    Protected Overridable Function GetApropiateBufferParameter(ByVal NombreParametro As String) As System.Data.Common.DbParameter
        Return Nothing
    End Function


    Protected Overridable Function GetApropiateCommandBulider(ByRef DataAdapter As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
        Return Nothing
    End Function

    Public Overridable Function GetApropiateConexion() As DbConnection
        Return Nothing
    End Function

    ''' <summary>
    ''' Exposes the live connection object; it is Nothing until a subclass opens one.
    ''' </summary>
    Public Overridable Function MyConexion() As DbConnection
        Return mdbconnection
    End Function

    ''' <summary>
    ''' The query methods call this before starting their own transaction on mdbconnection.
    ''' </summary>
    Protected Overridable Function GetApropiateTransaction() As DbTransaction
        Return Nothing
    End Function

    ''' <summary>
    ''' The generator's dialect follows the connection's database type, not its connection type.
    ''' </summary>
    Protected Overridable Function GetApropiateQueryGenerator() As cQueryGen
        Return GetApropiateQueryGenerator(Me)
    End Function

    ''' <summary>
    ''' Builds a generator bound to the log database, so the result depends on
    ''' AbrirBaseDeDatosParaLogs returning a connection.
    ''' </summary>
    Protected Overridable Function GetApropiateQueryGeneratorLOG() As cQueryGen
        Return GetApropiateQueryGenerator(AbrirBaseDeDatosParaLogs)
    End Function

    ''' <summary>
    ''' Access and Excel share the Office generator, and any unlisted type gets the SQL Server
    ''' generator. The descriptor's TipoBD is read directly, so aBD must have a connection
    ''' descriptor.
    ''' </summary>
    Private Shared Function GetApropiateQueryGenerator(ByVal aBD As cbasedatos) As cQueryGen
        Select Case aBD.m_cadenaconexion.TipoBD
            Case enumtipoBaseDeDatos.sqlserver
                Return New cQueryGeneratorSQLServer(aBD)
            Case enumtipoBaseDeDatos.oracle
                Return New cQueryGeneratorOracle(aBD)
            Case enumtipoBaseDeDatos.PostgreSQL
                Return New cQueryGeneratorPgSql(aBD)
            Case enumtipoBaseDeDatos.access
                Return New cQueryGeneratorOffice(aBD)
            Case enumtipoBaseDeDatos.excel
                Return New cQueryGeneratorOffice(aBD)
            Case enumtipoBaseDeDatos.db2
                Return New cQueryGeneratordb2(aBD)
            Case Else
                Return New cQueryGeneratorSQLServer(aBD)
        End Select
    End Function


    ''' <summary>
    ''' Lets callers add their own entries to the same trace the query methods write; it returns
    ''' Nothing when debugging is off.
    ''' </summary>
    Public Function AddDebugInfo(ByVal Texto As String, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String) As CDebugItem
        '' logica de depuración.
        If Not (debug Is Nothing) Then
            Return debug.Add(Texto, Tipo, Info)
        Else
            Return Nothing
        End If
    End Function

    Public Function AddDebugInfo(ByVal Texto As String, ByVal Tipo As CDebugItem.eTipoCodigo) As CDebugItem
        '' logica de depuración.
        If Not (debug Is Nothing) Then
            Return debug.Add(Texto, Tipo, String.Empty)
        Else
            Return Nothing
        End If
    End Function

    Public Function AddDebugInfo(ByVal Texto As String) As CDebugItem
        '' logica de depuración.
        If Not (debug Is Nothing) Then
            Return debug.Add(Texto, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Commands run without ForzarRollback are enlisted in whatever this returns; the base returns
    ''' Nothing, so they run outside any transaction.
    ''' </summary>
    Public Overridable Function TransaccionEnCurso() As DbTransaction
        Return Nothing
    End Function

    ''' <summary>
    ''' Hook for engine-specific rewriting of SQL text; the base returns it unchanged.
    ''' </summary>
    Public Overridable Function TratamientoSQL(ByVal SQL As String) As String
        Return SQL
    End Function


    ''' <summary>
    ''' Returns True exactly when a table came back; aSel is set to Nothing on failure when
    ''' exceptions are not being thrown.
    ''' </summary>
    Public Function AbrirSelect(ByVal txtSql As String, ByRef aSel As DataTable, Optional ByVal TimeOut As Integer = -1, Optional ByVal ForzarRollback As Boolean = False) As Boolean

        aSel = AbrirSelect(txtSql, TimeOut, ForzarRollback)
        Return (Not (aSel Is Nothing))

    End Function
    ''' <summary>
    ''' Main select path; every other AbrirSelect overload ends here with defaults of no timeout, no
    ''' forced rollback, an undefined debug type and no parameters.
    ''' </summary>
    Public Overridable Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String, ByVal parametros As IDictionary) As DataTable

        '' logica de depuración.
        Dim de As CDebugItem = Nothing
        If Not (debug Is Nothing) Then de = debug.Add(txtSql, Tipo, Info)

        Try

            Dim BDLogs As Boolean = (txtSql.ToLower.Contains("rollback") Or txtSql.ToLower.Contains("commit") Or _
                        txtSql.ToLower.Contains("<<<") Or txtSql.ToLower.Contains(" select count(*)"))

            Dim FHDesdeSelect As DateTime = DateTime.Now
            ' Cleared before running, so a stale error from an earlier call cannot make HayError
            ' report a failure here.
            m_exception = Nothing
            Dim dt As New DataTable
            Dim aTransaction As System.Data.Common.DbTransaction = Nothing
            Dim aDa As System.Data.Common.DbDataAdapter = GetApropiateDataAdapter()
            Try

                ' This early return happens before any transaction exists, so the Finally block
                ' has nothing to roll back.
                If aDa Is Nothing Then Return Nothing

                ' ForzarRollback runs the statement inside its own read-committed transaction,
                ' which the Finally block rolls back whether or not it succeeds, so any side
                ' effects are discarded.
                If ForzarRollback Then
                    aTransaction = GetApropiateTransaction()
                    aTransaction = mdbconnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    aDa.SelectCommand = GetApropiateCommand(txtSql, aTransaction)
                Else
                    aDa.SelectCommand = GetApropiateCommand(txtSql, Me.TransaccionEnCurso())
                End If

                ' Only positive values are applied, and they are first clamped to max_timeout.
                If TimeOut > 0 Then
                    If TimeOut > max_timeout Then TimeOut = max_timeout
                    aDa.SelectCommand.CommandTimeout = TimeOut
                End If
                'Obtención del DataTable
                If Not (parametros Is Nothing) Then
                    Dim infoParam As New System.Text.StringBuilder
                    ' A DbParameter value is added as it is and its dictionary key is ignored. A
                    ' Nothing value becomes DBNull, and any other value goes through the
                    ' AddParameter hook with the key as its name, which the base class leaves
                    ' empty.
                    For Each entrada As DictionaryEntry In parametros
                        If Not (debug Is Nothing) Then
                            infoParam.AppendLine(Me.TraceaParametro(entrada.Key.ToString, entrada.Value))
                        End If
                        If TypeOf (entrada.Value) Is System.Data.Common.DbParameter Then
                            aDa.SelectCommand.Parameters.Add(entrada.Value)
                        ElseIf entrada.Value Is Nothing Then
                            AddParameter(aDa.SelectCommand, entrada.Key.ToString, DBNull.Value)
                        Else
                            AddParameter(aDa.SelectCommand, entrada.Key.ToString, entrada.Value)
                        End If
                    Next
                    ' The collected parameter text is attached to this call's debug entry once,
                    ' after every parameter has been bound.
                    If Not (debug Is Nothing) Then
                        de.AdicionaInfo2Debug = infoParam.ToString
                    End If


                End If

                ' With IsolationLevelNoLock set, the adapter's Fill is replaced by a manual reader
                ' loop that builds the table itself.
                If Not IsolationLevelNoLock Then
                    aDa.Fill(dt)
                Else

                    Dim DbDr_ As DbDataReader = aDa.SelectCommand.ExecuteReader()
                    Try
                        If DbDr_.HasRows Then

                            Dim rwtable As Integer = 0
                            While DbDr_.Read()

                                ' Columns are created from the first row only, so their types come
                                ' from the first row's values, and later rows must fit those
                                ' types.
                                If rwtable = 0 Then

                                    For fieldnum As Integer = 0 To DbDr_.FieldCount - 1

                                        Dim fieldname As String = DbDr_.GetName(fieldnum)
                                        ' Duplicate names get a numeric prefix: a second ID column
                                        ' becomes 1ID, and a third tries 1ID, finds it taken, and
                                        ' becomes 2ID.
                                        If dt.Columns.Contains(fieldname) Then
                                            Dim num As Integer = 1
                                            While dt.Columns.Contains(fieldname)
                                                fieldname = num.ToString & DbDr_.GetName(fieldnum)
                                                num += 1
                                            End While
                                        End If
                                        Dim value As Object = DbDr_.GetValue(fieldnum)
                                        ' A NULL in the first row gives a column of the type the
                                        ' reader declares for it.
                                        If value Is System.DBNull.Value Then
                                            Dim cc As New DataColumn(fieldname, DbDr_.GetFieldType(fieldnum))
                                            dt.Columns.Add(cc)
                                        Else
                                            Dim cc As New DataColumn(fieldname, value.GetType())
                                            dt.Columns.Add(cc)
                                        End If

                                    Next fieldnum

                                End If

                                ' Values are copied by position, which matches the order in which
                                ' the columns were created above.
                                Dim dr As DataRow = dt.NewRow()

                                For fieldnum As Integer = 0 To DbDr_.FieldCount - 1
                                    dr.Item(fieldnum) = DbDr_.GetValue(fieldnum)
                                Next
                                dt.Rows.Add(dr)
                                rwtable += 1
                            End While

                        Else

                            ' With no rows there are no values to type the columns, so each one
                            ' takes the DataColumn default type of String.
                            For fieldnum As Integer = 0 To DbDr_.FieldCount - 1
                                Dim cc As New DataColumn(DbDr_.GetName(fieldnum))
                                dt.Columns.Add(cc)
                            Next fieldnum

                        End If

                    Catch ex As Exception
                        Throw ex
                    Finally
                        ' The reader is closed even when copying fails, so the connection can run
                        ' the next command.
                        DbDr_.Close()
                    End Try

                End If


                aDa.Dispose()

                'aquí obtenemos el tiempo de ejecución
                Dim Duracion As TimeSpan = DateTime.Now - FHDesdeSelect

                'to debug
                If Not (de Is Nothing) Then
                    ' The whole interval in milliseconds, so a 2.3 s query records 2300.
                    de.Mseg = CInt(Duracion.TotalMilliseconds)
                End If

                Return dt
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs after the return value has been computed, so a forced-rollback select still
                ' returns its data.
                If Not (aTransaction Is Nothing) Then aTransaction.Rollback()
            End Try

        Catch ex As Exception
            ' The error text goes into the debug entry before TrataExcepcion, so the trace records
            ' the failure even when the exception is rethrown.
            If Not (de Is Nothing) Then de.Err = ex.Message
            TrataExcepcion(ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Convenience overloads that fill the missing arguments with defaults and delegate to the full
    ''' AbrirSelect.
    ''' </summary>
    Public Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                ByVal Info As String, ByVal parametros As IDictionary) As DataTable
        Return AbrirSelect(txtSql, TimeOut, ForzarRollback, CDebugItem.eTipoCodigo._Sin_Definir, Info, _
                           parametros)
    End Function
    Public Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                  ByVal Info As String) As DataTable
        Return AbrirSelect(txtSql, TimeOut, ForzarRollback, CDebugItem.eTipoCodigo._Sin_Definir, Info, Nothing)
    End Function

    Public Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean) As DataTable
        Return AbrirSelect(txtSql, TimeOut, ForzarRollback, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function

    Public Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer) As DataTable
        Return AbrirSelect(txtSql, TimeOut, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function

    Public Function AbrirSelect(ByVal txtSql As String) As DataTable
        Return AbrirSelect(txtSql, -1, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function


    ''' <summary>
    ''' Builds the trace text for one parameter. A null value gives, for example, Key=NULL;. A
    ''' DbParameter is named by its own ParameterName, not by the key. Other values pass through
    ''' cUtilCadena.SQL with a flag that is True for non-numeric values.
    ''' </summary>
    Public Overridable Function TraceaParametro(ByVal Clave As String, ByVal aParam As Object) As String
        Dim Res As String = String.Empty
        Try

            Dim cad As String = String.Empty
            If aParam Is System.DBNull.Value OrElse aParam Is Nothing Then
                cad = Clave & "=NULL;"
            ElseIf TypeOf (aParam) Is System.Data.Common.DbParameter Then
                Dim aux As System.Data.Common.DbParameter = CType(aParam, System.Data.Common.DbParameter)
                cad = aux.ParameterName & "="
                If aux.Value Is System.DBNull.Value OrElse aux.Value Is Nothing Then
                    cad &= "NULL;"
                Else
                    cad &= cUtilCadena.SQL(aux.Value.ToString, Not IsNumeric(aux.Value), -1)
                End If
            Else
                cad = Clave & "=" & cUtilCadena.SQL(aParam.ToString, Not IsNumeric(aParam), -1)
            End If

            ' The result starts with a line break, so callers using AppendLine get the entries
            ' separated by blank lines.
            Res = Res & vbCrLf & cad

        Catch ex As Exception
            ' A formatting error returns its message as the trace text instead of raising, so
            ' tracing never stops the query.
            Return ex.Message
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Same sequence as AbrirSelect, except that it takes no parameters, has no NoLock reader path,
    ''' and fills a DataSet, so a batch returning several result sets yields one table per set.
    ''' </summary>
    Public Function AbrirSelectEnDataSet_(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                          ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String) As DataSet

        '' logica de depuración.
        Dim de As CDebugItem = Nothing
        If Not (debug Is Nothing) Then de = debug.Add(txtSql, Tipo, Info)

        Try

            Dim FHDesdeSelect As DateTime = DateTime.Now
            Dim esCountMasterQuery As Boolean = txtSql.ToLower.Contains("'null'")
            m_exception = Nothing
            Dim ds As New DataSet
            Dim aTransaction As System.Data.Common.DbTransaction = Nothing

            Dim aDa As System.Data.Common.DbDataAdapter = GetApropiateDataAdapter()
            Try

                If aDa Is Nothing Then Return Nothing


                If ForzarRollback Then
                    aTransaction = GetApropiateTransaction()
                    aTransaction = mdbconnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    aDa.SelectCommand = GetApropiateCommand(txtSql, aTransaction)
                Else
                    aDa.SelectCommand = GetApropiateCommand(txtSql, Me.TransaccionEnCurso())
                End If


                If TimeOut > 0 Then
                    If TimeOut > max_timeout Then TimeOut = max_timeout
                    aDa.SelectCommand.CommandTimeout = TimeOut
                End If
                'Obtención del DataTable
                aDa.Fill(ds)
                aDa.Dispose()

                'aquí obtenemos el tiempo de ejecución
                Dim Duracion As TimeSpan = DateTime.Now - FHDesdeSelect

                'to debug
                If Not (de Is Nothing) Then
                    de.Mseg = CInt(Duracion.TotalMilliseconds)
                End If

                Return ds
            Catch ex As Exception
                Throw ex
            Finally
                ' As in AbrirSelect, a forced transaction is rolled back after the data has been
                ' read.
                If Not (aTransaction Is Nothing) Then aTransaction.Rollback()
            End Try

        Catch ex As Exception
            If Not (de Is Nothing) Then de.Err = ex.Message
            TrataExcepcion(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a DataSet came back and passes it out through aDataSet.
    ''' </summary>
    Public Function AbrirSelectEnDataSet_(ByVal txtSql As String, ByRef aDataSet As DataSet, ByVal TimeOut As Integer, _
                                          ByVal ForzarRollback As Boolean, ByVal Tipo As CDebugItem.eTipoCodigo) As Boolean
        aDataSet = AbrirSelectEnDataSet_(txtSql, TimeOut, ForzarRollback, Tipo, String.Empty)
        Return (Not (aDataSet Is Nothing))
    End Function

    Public Function AbrirSelectEnDataSet_(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean) As DataSet
        Return AbrirSelectEnDataSet_(txtSql, TimeOut, ForzarRollback, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty)
    End Function


    Public Function AbrirSelectEnDataSet_(ByVal txtSql As String, ByVal TimeOut As Integer) As DataSet
        Return AbrirSelectEnDataSet_(txtSql, TimeOut, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty)
    End Function

    Public Function AbrirSelectEnDataSet_(ByVal txtSql As String) As DataSet
        Return AbrirSelectEnDataSet_(txtSql, -1, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty)
    End Function


    ''' <summary>
    ''' Scripts run through exactly the same path as single commands; subclasses can override this
    ''' to split or prepare a script first.
    ''' </summary>
    Public Overridable Function EjecutarScript(ByVal TxtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                               ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String, ByVal parametros As IDictionary) As Integer

        Return EjecutarComando(TxtSql, TimeOut, ForzarRollback, Tipo, Info, parametros)

    End Function

    ''' <summary>
    ''' Runs a non-query and returns the rows-affected count from ExecuteNonQuery, or 0 when there
    ''' is no command or an error occurs with exceptions off.
    ''' </summary>
    Public Overridable Function EjecutarComando(ByVal TxtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                                ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String, ByVal parametros As IDictionary) As Integer

        '' logica de depuración.
        Dim de As CDebugItem = Nothing
        If Not (debug Is Nothing) Then
            de = debug.Add(TxtSql, Tipo, Info)
        End If

        Try

            Dim FHDesdeSelect As DateTime = DateTime.Now

            m_exception = Nothing
            Dim aTransaction As DbTransaction = Nothing
            Dim aCmd As System.Data.Common.DbCommand = Nothing
            'Era SQLEjecutor
            Dim aObjSQL As cQueryGen = Me.GetApropiateQueryGenerator
            Dim txtParam As New System.Text.StringBuilder
            Dim reg As Integer

            Try
                If ForzarRollback Then
                    aTransaction = GetApropiateTransaction()
                    aTransaction = mdbconnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    aCmd = GetApropiateCommand(TxtSql, aTransaction)
                Else
                    aCmd = GetApropiateCommand(TxtSql, Me.TransaccionEnCurso())
                End If

                ' Returning here still passes through the Finally block, so a transaction already
                ' started for ForzarRollback is rolled back.
                If aCmd Is Nothing Then Return 0


                If TimeOut > 0 Then
                    If TimeOut > max_timeout Then TimeOut = max_timeout
                    aCmd.CommandTimeout = TimeOut
                End If

                ' Binding follows the same rules as AbrirSelect: DbParameter values go in as they
                ' are, Nothing becomes DBNull, and other values go through AddParameter.
                If Not parametros Is Nothing Then
                    For Each entrada As DictionaryEntry In parametros
                        If Not (debug Is Nothing) Then
                            txtParam.AppendLine(Me.TraceaParametro(entrada.Key.ToString, entrada.Value))
                        End If
                        If TypeOf (entrada.Value) Is DbParameter Then
                            aCmd.Parameters.Add(entrada.Value)
                        ElseIf entrada.Value Is Nothing Then
                            AddParameter(aCmd, entrada.Key.ToString, System.DBNull.Value)
                        Else
                            AddParameter(aCmd, entrada.Key.ToString, entrada.Value)
                        End If
                        ' The debug text is reassigned after each parameter with the accumulated
                        ' builder content, so the entry ends up holding every parameter.
                        If Not (debug Is Nothing) Then
                            de.AdicionaInfo2Debug = txtParam.ToString
                        End If
                    Next
                End If


                reg = aCmd.ExecuteNonQuery()


                aCmd.Dispose()

            Catch ex As Exception
                Throw ex
            Finally
                ' With ForzarRollback the affected-row count is still returned, but the changes
                ' themselves are undone here.
                If Not (aTransaction Is Nothing) Then aTransaction.Rollback()
            End Try

            Dim Duracion As TimeSpan = DateTime.Now - FHDesdeSelect

            'to debug
            If Not (de Is Nothing) Then
                ' Elapsed time is measured after the rollback, so it includes it.
                de.Mseg = CInt(Duracion.TotalMilliseconds)
            End If

            Return reg
        Catch ex As Exception
            If Not (de Is Nothing) Then de.Err = ex.Message
            TrataExcepcion(ex)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds the generator's query and parameters and runs them on this connection without a
    ''' forced rollback, using the generator's own timeout and debug settings.
    ''' </summary>
    Public Function EjecutarComando(ByVal Q As cQueryGen) As Integer
        Dim x As cSelect_ = Q.Build
        Return EjecutarComando(x.Query, Q.TimeOut, False, Q.DbgTipo, Q.DbgInfo, x.Paramters)
    End Function

    Public Function EjecutarComando(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                    ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String) As Integer
        Return EjecutarComando(txtSql, TimeOut, ForzarRollback, Tipo, Info, Nothing)
    End Function
    Public Function EjecutarComando(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, _
                                    ByVal Tipo As CDebugItem.eTipoCodigo) As Integer
        Return EjecutarComando(txtSql, TimeOut, ForzarRollback, Tipo, String.Empty, Nothing)
    End Function
    Public Function EjecutarComando(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean) As Integer
        Return EjecutarComando(txtSql, TimeOut, ForzarRollback, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function

    Public Function EjecutarComando(ByVal txtSql As String, ByVal TimeOut As Integer) As Integer
        Return EjecutarComando(txtSql, TimeOut, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function

    Public Function EjecutarComando(ByVal txtSql As String) As Integer
        Return EjecutarComando(txtSql, -1, False, CDebugItem.eTipoCodigo._Sin_Definir, String.Empty, Nothing)
    End Function


    ''' <summary>
    ''' Runs the statement on the separate log database, which is always closed afterwards; when
    ''' this object is itself the log database nothing is run, so logging never recurses.
    ''' </summary>
    Public Sub EjecutarComandoLOG(ByVal TxtSql As String, _
                                  Optional ByVal Timeout As Integer = -1, _
                                  Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.Traza, _
                                  Optional ByVal DbgInfo As String = "", _
                                  Optional ByVal Params As IDictionary = Nothing)

        If Not m_soybdlog Then
            Dim BDLog As cbasedatos = AbrirBaseDeDatosParaLogs
            Try
                BDLog.EjecutarComando(TxtSql, Timeout, False, DbgTipo, DbgInfo, Params)
            Finally
                BDLog.Cerrar()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row the log statement produces, for example a new
    ''' identity. It returns an empty string when no row comes back, and 0 when this object is the
    ''' log database.
    ''' </summary>
    Public Function EjecutarComandoLOG(ByVal aSel As cSelect_, _
                                       Optional ByVal Timeout As Integer = -1, _
                                       Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.Traza, _
                                       Optional ByVal DbgInfo As String = "") As Object

        Dim DevuelveID_or_ReadedRows As Object = String.Empty
        If m_soybdlog Then
            DevuelveID_or_ReadedRows = 0
        Else
            Dim BDLog As cbasedatos = AbrirBaseDeDatosParaLogs
            Try
                aSel.Open_(BDLog, Timeout, DbgTipo, DbgInfo)
                If Not aSel.EOF Then
                    DevuelveID_or_ReadedRows = aSel.Campo(0)
                End If
            Finally
                ' Both the result set and the log connection are closed even when opening the
                ' select fails.
                aSel.Close()
                BDLog.Cerrar()
            End Try
        End If
        Return DevuelveID_or_ReadedRows

    End Function

    ''' <summary>
    ''' Val turns the empty string from a rowless statement into 0, and an identity of 42 returned
    ''' as an object into 42.
    ''' </summary>
    Public Function EjecutarComandoLOG(ByVal Q As cQueryGen) As Integer
        Dim x As cSelect_ = Q.Build
        ' A statement that returns no row gives "", which counts as 0.
        Return CInt(Val(EjecutarComandoLOG(x, Q.TimeOut, Q.DbgTipo, Q.DbgInfo)))
    End Function

    ''' <summary>
    ''' ExecuteScalar puts the first column of the first row into escalar, or Nothing when there are
    ''' no rows. This path adds no debug entry and does not clear m_exception.
    ''' </summary>
    Public Function EjecutarEscalar(ByVal sql As String, ByRef escalar As Object, Optional ByVal timeout As Integer = -1, Optional ByVal forzarRollback As Boolean = False) As Boolean
        Dim res As Boolean

        Try
            Dim aCmd As System.Data.Common.DbCommand
            Dim aTransaction As System.Data.Common.DbTransaction = Nothing

            Try

                If forzarRollback Then
                    aTransaction = GetApropiateTransaction()
                    aTransaction = mdbconnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    aCmd = GetApropiateCommand(sql, aTransaction)
                Else
                    aCmd = GetApropiateCommand(sql, Me.TransaccionEnCurso)
                End If

                If aCmd Is Nothing Then Return False

                If timeout > 0 Then
                    If timeout > max_timeout Then timeout = max_timeout
                    aCmd.CommandTimeout = timeout
                End If

                'Ejecución del comando
                escalar = aCmd.ExecuteScalar
                aCmd.Dispose()

                res = True

            Catch ex As Exception
                Throw ex
            Finally
                ' A forced-rollback scalar still returns its value after its changes have been
                ' undone here.
                If Not (aTransaction Is Nothing) Then aTransaction.Rollback()
            End Try

        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Calls a stored procedure by name and wraps the first result table in a cSelect_. On failure
    ''' it returns Nothing unless TrataExcepcion rethrows.
    ''' </summary>
    Public Function EjecutarPA(ByVal nombrePA As String, ByVal parametros As IDictionary, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String, ByVal TimeOut As Integer) As cSelect_

        Dim aCmd As System.Data.Common.DbCommand = Nothing
        Dim atable As System.Data.DataTable = Nothing
        Dim da As System.Data.Common.DataAdapter = GetApropiateDataAdapter()
        ' This text exists only for the debug trace. With parameters @a=1 and @b=x it ends up as
        ' Exec proc @a=1,@b=x after the leading marker line.
        Dim sql As String = "--EjecutarPA " & vbCrLf & "Exec " & nombrePA & " "
        '' logica de depuración.
        Dim de As CDebugItem = Nothing
        ' The entry is created with empty SQL and receives the readable call text once the
        ' parameters are known.
        If Not (debug Is Nothing) Then de = debug.Add(String.Empty, Tipo, Info)

        Try

            Dim FHDesdeSelect As DateTime = DateTime.Now

            aCmd = GetApropiateCommand(nombrePA)
            aCmd.CommandType = CommandType.StoredProcedure
            ' The procedure always joins the current transaction; there is no forced-rollback
            ' option here.
            aCmd.Transaction = Me.TransaccionEnCurso()

            If Not parametros Is Nothing Then

                Dim aux As String = String.Empty
                For Each entrada As DictionaryEntry In parametros
                    sql = sql & aux & entrada.Key.ToString & "="
                    If TypeOf (entrada.Value) Is DbParameter Then
                        aCmd.Parameters.Add(entrada.Value)
                    Else
                        ' Unlike the other methods, a Nothing value is passed to AddParameter as
                        ' it is rather than being converted to DBNull first.
                        AddParameter(aCmd, entrada.Key.ToString, entrada.Value)
                    End If


                    If entrada.Value Is Nothing Then
                        sql = sql & "null"
                    Else
                        sql = sql & entrada.Value.ToString
                    End If

                    aux = ","
                Next

            End If
            ' Hook that lets engines add an output or return parameter after the caller's
            ' parameters.
            AddParameterRespuesta(aCmd)
            If Not (de Is Nothing) Then de.SQl = sql

            ' The adapter is rebuilt around the prepared command; timeout and filling go through
            ' overridable hooks because the base DataAdapter type has no SelectCommand.
            da = Me.GetApropiateDataAdapter(aCmd)
            If TimeOut > 0 Then
                If TimeOut > max_timeout Then TimeOut = max_timeout
                Me.DataAdapter_CommandTimeOut(da, TimeOut)
            End If

            atable = New DataTable
            Me.DataAdapter_FillDataTable(da, atable)

            Dim Duracion As TimeSpan = DateTime.Now - FHDesdeSelect
            If Not (de Is Nothing) Then de.Mseg = CInt(Duracion.TotalMilliseconds)

        Catch ex As Exception
            atable = Nothing
            If Not (de Is Nothing) Then de.Err = ex.Message
            TrataExcepcion(ex)
            Return Nothing
        Finally
            ' The command and adapter are disposed on success and failure alike.
            If Not (aCmd Is Nothing) Then aCmd.Dispose()
            If Not (da Is Nothing) Then da.Dispose()
            da = Nothing
            aCmd = Nothing
        End Try

        ' Reached only on success; the catch returns Nothing before this point.
        Return (New cSelect_(atable))

    End Function


    ''' <summary>
    ''' Empty in the base class; engines that need a response parameter override it.
    ''' </summary>
    Public Overridable Sub AddParameterRespuesta(ByVal cmd As System.Data.Common.DbCommand)

    End Sub

    Public Overridable Sub AddParameter(ByVal cmd As System.Data.Common.DbCommand, ByVal nombre As String, ByVal value As Object)

    End Sub

    ''' <summary>
    ''' Empty in the base class; without an override, EjecutarPA ignores its timeout.
    ''' </summary>
    Public Overridable Sub DataAdapter_CommandTimeOut(ByVal da As System.Data.Common.DataAdapter, ByVal timeout As Integer)

    End Sub

    ''' <summary>
    ''' Empty in the base class; without an override, EjecutarPA returns an empty table.
    ''' </summary>
    Public Overridable Sub DataAdapter_FillDataTable(ByVal da As System.Data.Common.DataAdapter, ByVal dt As System.Data.DataTable)

    End Sub

    'guardar imagenes

    Public Function guardarbinariodirectorio(ByVal archivobinario() As Byte, ByVal rutafichero As String, Optional ByVal timeout As Integer = -1) As Boolean

        ' Writes the bytes to a file, replacing any existing file. An empty array returns False
        ' without creating a file, and any error returns False without passing through
        ' TrataExcepcion.
        Dim file As FileStream = Nothing
        Try
            If archivobinario.Length > 0 Then
                Dim filein As New FileInfo(rutafichero.Trim)
                file = filein.Create
                file.Write(archivobinario, 0, Convert.ToInt32(archivobinario.Length))
                file.Flush()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally
            If Not (file Is Nothing) Then file.Close()
        End Try

    End Function


    'Devuelve en forma de matriz de bytes el contenido del fichero
    '
    Public Function ObtenerBinarioArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Byte()

        ' Returns the field's bytes, or Nothing when the field is null or the read fails.
        Try
            Dim Tmpbytes() As Byte = Nothing

            If Me.LeerArchivo(TableName, FieldName, WhereCond, Tmpbytes, timeout) Then Return Tmpbytes

            Return Nothing

        Catch ex As Exception
            TrataExcepcion(ex)

            Return Nothing
        End Try

    End Function

    Protected Overridable Function pGuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean

        Try
            ' WhereCond is appended verbatim, so it must include the WHERE keyword: table T, field
            ' F and WHERE ID=5 give UPDATE T SET F=@BUFFERIMG WHERE ID=5.
            Dim strSql As String = "UPDATE " & TableName & " SET " & FieldName & "=@BUFFERIMG " & WhereCond
            'antes de guardar toca generar el parámetro
            Dim aCmd As System.Data.Common.DbCommand = Me.GetApropiateCommand(strSql)
            Dim Param As System.Data.Common.DbParameter = GetApropiateBufferParameter("@BUFFERIMG")
            aCmd.Parameters.Add(Param)

            aCmd.Parameters("@BUFFERIMG").Value = buffer
            aCmd.ExecuteNonQuery()

            aCmd.Dispose()

            Return True

        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' The buffer is passed ByRef, so in the old file mode the caller's array is replaced by a
    ''' longer one.
    ''' </summary>
    Public Overridable Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
        Try
            If Me.TratamientoDeFicherosAntiguo Then
                ' The upper bound becomes the old length, adding one zero byte: a 10-byte buffer
                ' becomes 11 bytes ending in 0, and LeerArchivo strips that byte under the same
                ' setting.
                ReDim Preserve buffer(buffer.Length)
            End If

            Return pGuardarArchivo(TableName, FieldName, WhereCond, buffer)
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function


    Public Overridable Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String) As Boolean

        Try

            Using fs As New FileStream(RutaFichero, FileMode.Open, FileAccess.Read)
                'Leemos, del fichero el contenido
                Dim flength As Integer
                ' Visual Basic array bounds are inclusive, so a 10-byte file gives buffer(10), 11
                ' bytes with a trailing zero, in the old mode, and buffer(9), exactly 10 bytes,
                ' otherwise.
                If Me.TratamientoDeFicherosAntiguo Then
                    flength = Convert.ToInt32(fs.Length)
                Else
                    flength = Convert.ToInt32(fs.Length) - 1
                End If
                Dim buffer(flength) As Byte
                ' The whole file is read in a single call into the start of the buffer; any extra
                ' byte in the old mode stays 0.
                fs.Read(buffer, 0, Convert.ToInt32(fs.Length))
                fs.Close()

                Return pGuardarArchivo(TableName, FieldName, WhereCond, buffer)
            End Using

        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Thin wrappers with no optional ByRef arguments, so the file variants can be called from C#.
    ''' </summary>
    Public Function GuardarArchivoCSharp(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String) As Boolean
        Return Me.GuardarArchivo(TableName, FieldName, WhereCond, RutaFichero)
    End Function

    Public Function LeerArchivoCSharp(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String, Optional ByVal timeout As Integer = -1) As Boolean
        Return Me.LeerArchivo(TableName, FieldName, WhereCond, RutaFichero, timeout)
    End Function

    ''' <summary>
    ''' Reads the field's bytes and writes them to the file path. When the field is null or the read
    ''' fails, no file is created and False is returned.
    ''' </summary>
    Public Overridable Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String, Optional ByVal timeout As Integer = -1) As Boolean

        Dim file As FileStream = Nothing
        Try

            Dim Tmpbytes() As Byte = Nothing
            If LeerArchivo(TableName, FieldName, WhereCond, Tmpbytes, timeout) Then

                'ok, ahora toca grabar a fichero
                Dim filein As New FileInfo(RutaFichero.Trim)
                file = filein.Create
                file.Write(Tmpbytes, 0, Convert.ToInt32(Tmpbytes.Length))
                file.Flush()
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        Finally
            If Not (file Is Nothing) Then file.Close()
        End Try


    End Function

    Public Overridable Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef Buffer() As Byte, Optional ByVal timeout As Integer = -1) As Boolean


        Try

            'Obtenemos el contenido en Buffer
            Dim strSql As String = "SELECT " & FieldName & " FROM " & TableName & " " & WhereCond

            ' As with pGuardarArchivo, WhereCond is appended verbatim and must carry its own WHERE
            ' keyword.
            Dim oledbda As System.Data.Common.DbDataAdapter = Me.GetApropiateDataAdapter(strSql)
            Dim ds As New DataSet
            Dim oledbcb As DbCommandBuilder = Me.GetApropiateCommandBulider(oledbda)
            ' AddWithKey loads key information along with the data, so the adapter knows the
            ' table's primary key.
            oledbda.MissingSchemaAction = MissingSchemaAction.AddWithKey

            If timeout > 0 Then
                If timeout > max_timeout Then timeout = max_timeout
                oledbda.SelectCommand.CommandTimeout = timeout
            End If

            ' The DataSet table is named after the SQL text, and it is read back below by index 0.
            oledbda.Fill(ds, strSql)

            ' Only the first row is used; an empty result throws here, and the error ends in
            ' TrataExcepcion with a False result.
            Dim dr As DataRow = ds.Tables(0).Rows(0)

            ' A null field is detected by its type name and reported as False, leaving Buffer
            ' unchanged.
            If dr(FieldName).GetType.ToString = "System.DBNull" Then
                Return False
            End If

            ' A column that does not hold binary data fails this conversion and goes to the catch.
            Buffer = CType(dr.Item(FieldName), Byte())

            'para deshacernos de un trayler que el gestor nos ha detectado en los algunos archivos BINARIOS, con esto queda limpio
            If Me.TratamientoDeFicherosAntiguo Then
                ' Shrinks the array by one: upper bound Length - 2 turns 11 bytes ending in 0 into
                ' 10 bytes, undoing the byte GuardarArchivo adds in the same mode.
                If Buffer(Buffer.Length - 1) = 0 Then
                    ReDim Preserve Buffer(Buffer.Length - 2)
                End If
            End If
            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function

    Public Overridable Function ComprobarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Long

        Try

            ' DATALENGTH is the SQL Server way to get the stored size in bytes; engines with
            ' another function override this. A missing row gives 0.
            Dim strSql As String = "SELECT DATALENGTH(" & FieldName & ") FROM " & TableName & " " & WhereCond
            Dim tssel_ As New cSelect_(Me, strSql)

            If Not tssel_.EOF Then
                Return CLng(tssel_.CampoNumSiExiste(0, 0))
            Else
                Return 0
            End If

        Catch ex As Exception
            TrataExcepcion(ex)
            Return 0
        End Try

    End Function

    Public Function Image2Bytes(ByVal img As System.Drawing.Image) As Byte()

        Try

            Dim fich As String = System.IO.Path.GetTempFileName
            ' Always saved as PNG, whatever the source format, by way of a temporary file that is
            ' closed and deleted however the save ends. Any failure returns Nothing without going
            ' through TrataExcepcion.
            Using outStream As New System.IO.FileStream(fich, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None, 4096, IO.FileOptions.DeleteOnClose)
                img.Save(outStream, System.Drawing.Imaging.ImageFormat.Png)
                outStream.Position = 0
                ' The PNG is read back from the start of the temporary file into an array of
                ' exactly its length in one read.
                Dim t As Integer = CInt(outStream.Length)
                Dim bytes(t - 1) As Byte
                outStream.Read(bytes, 0, t)
                outStream.Close()
                Return bytes
            End Using

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns Nothing for a missing array and for bytes that do not decode as an image.
    ''' </summary>
    Public Function Bytes2Image(ByVal bytes() As Byte) As System.Drawing.Image

        Try
            If bytes Is Nothing Then Return Nothing

            ' The stream is not closed, because GDI+ needs the source stream to stay open for the
            ' Bitmap's lifetime.
            Dim outStream As New System.IO.MemoryStream(bytes)

            Dim bmp As System.Drawing.Bitmap = Nothing
            Try
                bmp = New System.Drawing.Bitmap(outStream)
            Catch ex As Exception
                bmp = Nothing
            End Try

            Return bmp
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function IncorporarIdentitity_(ByVal TxtSql As String) As String

        ' SET NOCOUNT ON suppresses the rows-affected messages, so the trailing SELECT is the
        ' batch's result: an insert text comes back as a single row with an ID column holding the
        ' identity value.
        Return " SET NOCOUNT ON " & TxtSql & " SELECT @@IDENTITY AS ID   SET NOCOUNT OFF "

    End Function

    ''' <summary>
    ''' The overridable form returns the text unchanged; engines that support identity retrieval
    ''' wrap it in their own way.
    ''' </summary>
    Public Overridable Function IncorporarIdentitity(ByVal TxtSql As String) As String

        Return TxtSql

    End Function

    ''' <summary>
    ''' As the Default property, db("T") is shorthand for ExisteTabla("T"). The base class reports
    ''' every object as missing.
    ''' </summary>
    Default Public Overridable ReadOnly Property ExisteTabla(ByVal Nombre As String) As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ExisteVista(ByVal Nombre As String) As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ExisteElProcedimiento(ByVal Nombre As String) As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ExisteLaFuncion(ByVal Nombre As String) As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ExisteColumna(ByVal Columna As String, ByVal EnTabla As String) As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Engine-specific; the base class offers no computed-field lookup.
    ''' </summary>
    Public Overridable Function GetComputedFields(ByVal Tabla As String, ByVal ListOfCampos As String) As cSelect_
        Return Nothing
    End Function

    ''' <summary>
    ''' Empty in the base class, while TransaccionEnCurso returns Nothing, so without an override
    ''' every statement runs in its own implicit transaction.
    ''' </summary>
    Public Overridable Sub BeginTransaction()

    End Sub


    Public Overridable Sub CommitTransaction()

    End Sub


    Public Overridable Sub rollbacktransaction()

    End Sub


#Region "SELECT DE SERVIDOR"


    ''' <summary>
    ''' Asks the server for its clock through the query generator and falls back to the client's
    ''' clock on any error.
    ''' </summary>
    Public Overridable Function Now() As Date
        Try
            Return Me.GetApropiateQueryGenerator.Now
        Catch ex As Exception
            Return DateTime.Now
        End Try
    End Function

    ''' <summary>
    ''' Uses a server-generated GUID when possible and otherwise a client-generated one.
    ''' </summary>
    Public Overridable Function NewGUID() As String
        Try
            Return Me.GetApropiateQueryGenerator.NewGUID
        Catch ex As Exception
            Return System.Guid.NewGuid.ToString
        End Try
    End Function


    ''' <summary>
    ''' Returns an empty string rather than raising when the server cannot be asked.
    ''' </summary>
    Public Overridable Function BDName() As String
        Try
            Return Me.GetApropiateQueryGenerator.BDName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Falls back to the client's local zone id when the server query fails.
    ''' </summary>
    Public Overridable Function TimeZoneName() As String
        Try
            Return Me.GetApropiateQueryGenerator.GetTimeZoneName
        Catch ex As Exception
            Return cTimeZoneInfo.LocalTimeZoneId
        End Try
    End Function

    ''' <summary>
    ''' An unrecognised zone name also falls back to the local zone, so the result is never Nothing.
    ''' </summary>
    Public Overridable Function TimeZone() As cTimeZoneInfo
        Dim tz As cTimeZoneInfo = cTimeZoneInfo.Create(Me.TimeZoneName)
        If tz Is Nothing Then
            tz = cTimeZoneInfo.LocalTimeZoneInfo
        End If

        Return tz
    End Function

    Public Overridable Function type() As String

        Return String.Empty
    End Function

    ''' <summary>
    ''' Select_ListOfColumnXId reads this to decide whether string ids are compared through LOWER.
    ''' </summary>
    Public Overridable Function CaseSensitive() As Boolean
        Return False
    End Function


    Public Overridable Function version() As String
        Return String.Empty
    End Function


    Public Overridable Function versionFull() As String
        Return String.Empty
    End Function


    ''' <summary>
    ''' Lazily cached: Nothing means not loaded yet, and once pGetSchemaName stores any value, even
    ''' an empty string, later calls reuse it without asking again.
    ''' </summary>
    Public Overridable Function SchemaName() As String
        If m_SchemaName Is Nothing Then
            Me.pGetSchemaName()
        End If
        Return m_SchemaName

    End Function

    ''' <summary>
    ''' Setting an empty string rather than leaving Nothing is what stops SchemaName from reloading
    ''' on every call.
    ''' </summary>
    Protected Overridable Sub pGetSchemaName()
        m_SchemaName = String.Empty
    End Sub


    ''' <summary>
    ''' Returns an empty result set in the base class, so callers can iterate without a null check.
    ''' </summary>
    Public Overridable Function SPECIAL_ListaColumnasParaSQL_cPRoceso(ByVal aTBLName As String) As cSelect_
        Return New cSelect_()
    End Function

#End Region

#Region "OBTENER INFORMACIÓN TABLAS Y COLUMNAS"

    ''' <summary>
    ''' Engine-specific catalog queries used by subclass metadata methods; the base has none.
    ''' </summary>
    Protected Overridable ReadOnly Property CFD_TABLASYVISTAS As String
        Get
            Return String.Empty
        End Get
    End Property

    Protected Overridable ReadOnly Property CFD_COLUMNAS As String
        Get
            Return String.Empty
        End Get
    End Property


    ''' <summary>
    ''' The metadata lookups return Nothing in the base class, so callers must check for Nothing.
    ''' </summary>
    Public Overridable Function ObtenerTablasYVistas() As cSelect_
        Return Nothing
    End Function

    Public Overridable Function ObtenerTablasYVistasXCadena(ByVal pattern As String) As cSelect_
        Return Nothing
    End Function

    Public Overridable Function ObtenerTablas() As cSelect_
        Return Nothing
    End Function

    Public Overridable Function ObtenerVistas() As cSelect_
        Return Nothing
    End Function

    Public Overridable Function ObtenerColumnasDeTabla(ByVal nbtabla As String) As cSelect_
        Return Nothing
    End Function

    Public Overridable Function ObtenerColumnasDeTablaXCadena(ByVal nbtabla As String, ByVal pattern As String) As cSelect_
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns False when the column already exists, and True once the ALTER has run.
    ''' </summary>
    Public Overridable Function AddColumn(ByVal tabla As String, ByVal nombre As String, ByVal tipodato As String, ByVal Null As Boolean) As Boolean

        Try
            'Compruebo la existencia de la columna
            If Me.ExisteColumna(nombre, tabla) Then Return False

            ' Names are trimmed and upper-cased: table clientes, column nif, type VARCHAR(20) and
            ' nullable give ALTER TABLE CLIENTES ADD NIF VARCHAR(20) NULL.
            Dim sql As String = "ALTER TABLE " & tabla.ToUpper.Trim & " ADD " & nombre.ToUpper.Trim & " " & tipodato & " " & IIf(Null, "NULL", "NOT NULL")
            ' The statement is executed by constructing a cSelect_ over it and then closing it
            ' straight away.
            Dim asel_ As New cSelect_(Me, sql)
            asel_.Close()
            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the column is already absent, so calling it twice reports success both
    ''' times.
    ''' </summary>
    Public Overridable Function DeleteColumn(ByVal tabla As String, ByVal nombre As String) As Boolean

        Try
            'Compruebo la existencia de la columna
            If Not Me.ExisteColumna(nombre, tabla) Then Return True

            Dim sql As String = "ALTER TABLE " & tabla.ToUpper.Trim & " DROP COLUMN " & nombre.ToUpper.Trim
            Dim asel_ As New cSelect_(Me, sql)
            asel_.Close()

            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try

    End Function

#End Region

#Region "CONSTRUIR - ESTRUCTURAS T-SQL"

    ''' <summary>
    ''' Hook for engines that must adjust a table name; the base returns it unchanged.
    ''' </summary>
    Public Overridable Function CheckTableName(ByVal aNombre As String) As String
        Return aNombre
    End Function


    Public Overridable Function CreateTableConPrimaryKey(ByVal tabla As String, ByVal IdColumnName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The base class declares integers, dates, times and booleans as fixed-precision NUMERIC
    ''' columns; engines override these with native types.
    ''' </summary>
    Public Overridable Function Declare_INT_Column() As String
        Return "NUMERIC(10,0)"
    End Function

    'Sobrecargas para declaraciones de campos de Comun (SISTEMA ALVAVEX)
    Public Overridable Function Declare_CIBFECHA_Column() As String
        Return "NUMERIC(10,0)"
    End Function
    Public Overridable Function Declare_CIBFECHAHORA_Column() As String
        Return ("NUMERIC(12,0)")
    End Function

    Public Overridable Function Declare_CIBFECHAHORASEGUNDOS_Column() As String
        Return ("NUMERIC(14,0)")
    End Function
    Public Overridable Function Declare_CIBHORA_Column() As String
        Return ("NUMERIC(4,0)")
    End Function
    Public Overridable Function Declare_BOOLEAN_Column() As String
        Return ("NUMERIC(1,0)")
    End Function


    ''' <summary>
    ''' Non-positive sizes fall back to defaults: (12, 2) gives NUMERIC(12,2) and (0, -1) gives
    ''' NUMERIC(30,0).
    ''' </summary>
    Public Overridable Function Declare_NUMERIC_Column(ByVal Tamano As Integer, ByVal Decimales As Integer) As String
        Return "NUMERIC(" & IIf(Tamano > 0, Tamano.ToString, "30") & "," & IIf(Decimales >= 0, CStr(Decimales), "0") & ")"
    End Function

    ''' <summary>
    ''' A size of 0 or less gives VARCHAR(255); likewise CHAR below falls back to CHAR(1).
    ''' </summary>
    Public Overridable Function Declare_VARCHAR_Column(ByVal Tamano As Integer) As String
        Return "VARCHAR(" & IIf(Tamano > 0, Tamano.ToString, "255") & ")"
    End Function

    Public Overridable Function Declare_CHAR_Column(ByVal Tamano As Integer) As String
        Return "CHAR(" & IIf(Tamano > 0, Tamano.ToString, "1") & ")"
    End Function

    Public Overridable Function Declare_TEXT_Column() As String
        Return "TEXT"
    End Function

    ''' <summary>
    ''' IMAGE is the SQL Server binary type; other engines override this.
    ''' </summary>
    Public Overridable Function Declare_BINARY_Column() As String
        Return "IMAGE"
    End Function
#End Region

    Public Overridable Function NewQueryGenerator() As cQueryGen

        Return _
            Me.GetApropiateQueryGenerator()
    End Function
    ''' <summary>
    ''' Generator bound to the log database; depends on AbrirBaseDeDatosParaLogs being overridden.
    ''' </summary>
    Public Overridable Function NewQueryGeneratorLOG() As cQueryGen
        Return GetApropiateQueryGeneratorLOG
    End Function


    ''' <summary>
    ''' Selects every column of a table, limited by Top and optionally ordered; the ordering is
    ''' applied only when a non-empty column list is given.
    ''' </summary>
    Public Overridable Function Select_AllRows(ByVal Tabl As String, ByVal Top As Integer, ByVal OrderByColumns As String, _
                                      ByVal TimeOut As Integer, ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal Info As String) As cSelect_
        Dim Q As cQueryGen = Me.GetApropiateQueryGenerator

        Q.Table = Tabl
        Q.Top = Top
        Q.TimeOut = TimeOut
        Q.DbgTipo = DbgTipo
        Q.DbgInfo = Info

        If Not cUtilCadena.IsNull(OrderByColumns) Then
            Q.OrderBy = cQueryGen._Str2ListOfColumns(OrderByColumns)
        End If

        Return Q.Build_And_Execute_Select

    End Function

    ''' <summary>
    ''' The column list "*" turns this into the all-columns form of Select_ListOfColumnXId.
    ''' </summary>
    Public Overridable Function Select_AllColumnsXId(ByVal Tabl As String, ByVal Top As Integer, ByVal IdColumn As String, ByVal IdValue As String, _
                                            ByVal TipoDelId As cQueryGen.eTipoDato, ByVal OrderBy As String, ByVal TimeOut As Integer, _
                                            ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal Info As String) As cSelect_

        Return Me.Select_ListOfColumnXId(Tabl, Top, "*", IdColumn, IdValue, TipoDelId, OrderBy, TimeOut, DbgTipo, Info)

    End Function

    Public Overridable Function Select_AllColumnsXId(ByVal Tabl As String, ByVal Top As Integer, ByVal IdColumn As String, ByVal IdValue As String, _
                                            ByVal TipoDelId As cQueryGen.eTipoDato, ByVal TimeOut As Integer, _
                                            ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal Info As String) As cSelect_

        Return Select_ListOfColumnXId(Tabl, Top, "*", IdColumn, IdValue, TipoDelId, String.Empty, TimeOut, DbgTipo, Info)

    End Function

    Public Overridable Function Select_ListOfColumnXId(ByVal Tabl As String, ByVal Top As Integer, ByVal ListOfColumns As String, _
                                             ByVal IdColumna As String, ByVal IdValue As Object, _
                                             ByVal TipoDelId As cQueryGen.eTipoDato, ByVal TimeOut As Integer, _
                                             ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal Info As String) As cSelect_

        Return Me.Select_ListOfColumnXId(Tabl, Top, ListOfColumns, IdColumna, IdValue, TipoDelId, String.Empty, TimeOut, DbgTipo, Info)

    End Function

    ''' <summary>
    ''' Builds a parameterised select filtered by one id column. The id value always travels as the
    ''' parameter MyId rather than being embedded in the SQL.
    ''' </summary>
    Public Overridable Function Select_ListOfColumnXId(ByVal Tabl As String, ByVal Top As Integer, ByVal ListOfColumns As String, _
                                             ByVal IdColumna As String, ByVal IdValue As Object, _
                                             ByVal TipoDelId As cQueryGen.eTipoDato, ByVal OrderBy As String, ByVal TimeOut As Integer, _
                                             ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal Info As String) As cSelect_

        Dim Q As cQueryGen = Me.GetApropiateQueryGenerator

        Q.Table = Tabl
        Q.Top = Top
        Q.TimeOut = TimeOut
        Q.DbgTipo = DbgTipo
        Q.DbgInfo = Info
        Q.Columnas = cQueryGen._Str2ListOfColumns(ListOfColumns)

        ' Without an id column no WHERE clause is added, so every row up to Top is returned.
        If Not cUtilCadena.IsNull(IdColumna) Then
            ' On case-sensitive engines string ids are compared in lower case on both sides: an
            ' IdValue of AbC is sent as abc and matched against LOWER of the column.
            If TipoDelId = cQueryGen.eTipoDato.ValStr AndAlso Me.CaseSensitive Then
                Dim miparam1 As cQueryGen.cParam = New cQueryGen.cParam("MyId", _
                                                                        CStr(IdValue).ToLower, cQueryGen.eTipoDato.ValStr)

                Q.Parameters.Add(miparam1)

                Q.WhereCondition = New cQueryGen.cBooleanExp(
                                                            New cQueryGen.cCond(
                                                                New cQueryGen.cExpFuncion("LOWER", New cQueryGen.cExpCol(IdColumna)),
                                                                cQueryGen.eTipoCond.IgualQue,
                                                                New cQueryGen.cExpParameter(miparam1)))

            Else
                ' In all other cases the value is passed with the caller's data type and compared
                ' for plain equality.
                Dim miparam2 As cQueryGen.cParam = New cQueryGen.cParam("MyId", _
                                                                        IdValue, TipoDelId)
                Q.Parameters.Add(miparam2)

                Q.WhereCondition = New cQueryGen.cBooleanExp(
                                        New cQueryGen.cCond(
                                            New cQueryGen.cExpCol(IdColumna),
                                            cQueryGen.eTipoCond.IgualQue,
                                            New cQueryGen.cExpParameter(miparam2)))
            End If
        End If

        If Not cUtilCadena.IsNull(OrderBy) Then
            Q.OrderBy = cQueryGen._Str2ListOfColumns(OrderBy)
        End If

        Return Q.Build_And_Execute_Select

    End Function

    ''' <summary>
    ''' A usable identifier must be non-empty after trimming, at most TamanioMaximoNombre characters
    ''' long, must not start with a digit, and may contain only characters from
    ''' CaracteresValidosParaNombre.
    ''' </summary>
    Public Overridable Function IsValidName(ByVal name As String) As Boolean
        If cUtilCadena.IsNull(name) Then
            Return False
        Else
            ' Trimming affects only this local copy; surrounding spaces are ignored, but an inner
            ' space fails the character check below.
            name = name.Trim
            If name.Length > TamanioMaximoNombre Then Return False
            ' A leading digit is rejected, so 1abc fails while abc1 passes.
            If IsNumeric(name(0)) Then Return False
            For Each letra As Char In name
                ' Each character is checked against the allowed set, so mi_tabla passes and
                ' mi-tabla fails on the hyphen.
                If Not Me.CaracteresValidosParaNombre.Contains(CStr(letra)) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function
#Region "objetos en bd"


    ''' <summary>
    ''' Columns and tables share the same rules unless an engine overrides one of them.
    ''' </summary>
    Public Overridable Function IsValidColumnName(ByVal name As String) As Boolean
        Return IsValidName(name)
    End Function

    Public Overridable Function IsValidTableName(ByVal name As String) As Boolean
        Return IsValidName(name)
    End Function


    ''' <summary>
    ''' ASCII letters, digits and underscore only; accented letters fail IsValidName.
    ''' </summary>
    Public Overridable ReadOnly Property CaracteresValidosParaNombre() As String
        Get
            Return "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789_"
        End Get
    End Property

    ''' <summary>
    ''' A 129-character name fails IsValidName; engines with a different limit override this.
    ''' </summary>
    Public Overridable ReadOnly Property TamanioMaximoNombre() As Integer
        Get
            Return 128

        End Get
    End Property
#End Region

End Class
