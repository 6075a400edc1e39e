' Adapts the shared cBaseDatos layer to PostgreSQL through the Npgsql provider. The factory
' overrides hand back Npgsql connections, commands, adapters, parameters and command builders, and
' the command and adapter factories read the connection that Abrir stores in mdbconnection, so
' Abrir must run before them. Metadata queries for the version, schema, database name, tables,
' columns and routines are sent as SQL text through _Comunes.cSelect_, and their answer is read
' from field 0; several of these answers are cached in fields after the first call. Transactions
' are driven by sending BEGIN, COMMIT and ROLLBACK as plain statements through EjecutarComando,
' and GetApropiateTransaction returns Nothing.
Imports System.Runtime.CompilerServices
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.Common

<Serializable()> _
Public Class cBDPgSQL
    Inherits cBaseDatos

    Public Sub New(ByVal acadenaconexion As cConexionString)
        MyBase.New(acadenaconexion)
    End Sub

    ''' <summary>
    ''' Opens the given connection or reuses it. When Conexion is Nothing, a new Npgsql connection
    ''' is created and, because the parameter is ByRef, handed back to the caller. The result is the
    ''' inherited Conectado value, not the result of Open. Any exception goes to TrataExcepcion and
    ''' gives False, and mdbconnection is then left as it was, because the assignment below is never
    ''' reached.
    ''' </summary>
    Public Overrides Function Abrir(ByRef Conexion As Data.Common.DbConnection) As Boolean
        Try
            m_exception = Nothing
            If Conexion Is Nothing Then Conexion = New Npgsql.NpgsqlConnection(m_cadenaconexion.ToString)

            ' Only a closed connection gets the connection string and is opened, so a connection
            ' that is already open is adopted untouched. For the blank connection passed in by the
            ' overload below, this is where its string is supplied.
            If Conexion.State = ConnectionState.Closed Then
                Dim nb As String = m_cadenaconexion.ToString
                Conexion.ConnectionString = nb
                Conexion.Open()
            End If

            mdbconnection = Conexion

            Return Conectado
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always starts from a new connection with no string, which the overload above fills in and
    ''' opens. The argument is a temporary, so afterwards the new connection can be reached only
    ''' through mdbconnection.
    ''' </summary>
    Public Overrides Function Abrir() As Boolean
        Try
            m_exception = Nothing
            Return Me.Abrir(New Npgsql.NpgsqlConnection)
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function
  
    ''' <summary>
    ''' A log instance returns itself. Otherwise a second cBDPgSQL on the same connection string is
    ''' created with its own connection and flagged m_soybdlog, so that asking it for its log
    ''' database returns it instead of opening yet another one. Abrir catches its own errors, so abd
    ''' can come back unopened. Only an exception thrown while building it makes the current
    ''' instance act as the log database.
    ''' </summary>
    Protected Overrides ReadOnly Property AbrirBaseDeDatosParaLogs() As cBaseDatos
        Get
            If m_soybdlog = True Then Return Me
            Try
                Dim abd As New cBDPgSQL(Me.ConnectionString)
                abd.m_soybdlog = True
                abd.Abrir()

                Return abd
            Catch ex As Exception
                Return Me
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always reads False. The setter stores False in pTratamientoDeFicherosAntiguo whatever value
    ''' is given, so the flag can't be switched on for this provider.
    ''' </summary>
    Public Overrides Property TratamientoDeFicherosAntiguo() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            pTratamientoDeFicherosAntiguo = False
        End Set
    End Property

    Public Overrides Function TratamientoSQL(ByVal SQL As String) As String
        'Devolvemos la cadena SQL sin tocar.
        Return SQL
    End Function

    ''' <summary>
    ''' Clears the Npgsql pool belonging to the current connection, which discards its idle pooled
    ''' connections. Before Abrir has stored a connection, this does nothing.
    ''' </summary>
    Public Overrides Sub ClearPool()
        If mdbconnection IsNot Nothing Then
            Npgsql.NpgsqlConnection.ClearPool(CType(mdbconnection, Npgsql.NpgsqlConnection))
        End If
    End Sub

    ''' <summary>
    ''' AddWithValue leaves Npgsql to infer the database type from the .NET type of the value.
    ''' </summary>
    Public Overrides Sub AddParameter(ByVal cmd As System.Data.Common.DbCommand, ByVal nombre As String, ByVal value As Object)
        ' Nothing is sent as DBNull, as the other providers do.
        CType(cmd, Npgsql.NpgsqlCommand).Parameters.AddWithValue(nombre, If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Only the SelectCommand gets the timeout, in seconds as in ADO.NET. The adapter must be an
    ''' Npgsql adapter that already has a SelectCommand.
    ''' </summary>
    Public Overrides Sub DataAdapter_CommandTimeOut(ByVal da As System.Data.Common.DataAdapter, ByVal timeout As Integer)
        CType(da, Npgsql.NpgsqlDataAdapter).SelectCommand.CommandTimeout = timeout
    End Sub
    Public Overrides Sub DataAdapter_FillDataTable(ByVal da As DataAdapter, ByVal dt As DataTable)
        CType(da, Npgsql.NpgsqlDataAdapter).Fill(dt)
    End Sub


    ''' <summary>
    ''' With no SQL, returns a bare adapter for the caller to set up. Otherwise the adapter's select
    ''' command is bound to whatever connection mdbconnection holds at that moment.
    ''' </summary>
    Protected Overrides Function GetApropiateDataAdapter(Optional ByVal TxtSql As String = "") As DbDataAdapter
        If String.IsNullOrEmpty(TxtSql) Then
            Return New Npgsql.NpgsqlDataAdapter
        Else
            Return New Npgsql.NpgsqlDataAdapter(TxtSql, CType(mdbconnection, Npgsql.NpgsqlConnection))
        End If
    End Function

    ''' <summary>
    ''' A Nothing command falls back to the bare adapter from the overload above. Otherwise the
    ''' command, which must be an NpgsqlCommand, becomes the SelectCommand together with its own
    ''' connection.
    ''' </summary>
    Protected Overrides Function GetApropiateDataAdapter(ByVal aDBComand As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        If aDBComand Is Nothing Then
            Return GetApropiateDataAdapter()
        Else
            Return New Npgsql.NpgsqlDataAdapter(CType(aDBComand, Npgsql.NpgsqlCommand))
        End If
    End Function

    ''' <summary>
    ''' The Transaction argument is not used. Transactions here are started by BeginTransaction as
    ''' SQL on the same connection, so commands need only that connection.
    ''' </summary>
    Public Overrides Function GetApropiateCommand(ByVal TxtSql As String, Optional ByVal Transaction As DbTransaction = Nothing) As DbCommand
        Return New Npgsql.NpgsqlCommand(TxtSql, CType(Me.mdbconnection, Npgsql.NpgsqlConnection))
    End Function

    ''' <summary>
    ''' Buffer parameters are given the bytea type explicitly rather than having it inferred from
    ''' the value.
    ''' </summary>
    Protected Overrides Function GetApropiateBufferParameter(ByVal NombreParametro As String) As Data.Common.DbParameter
        Return New Npgsql.NpgsqlParameter(NombreParametro, NpgsqlTypes.NpgsqlDbType.Bytea)
    End Function

    ''' <summary>
    ''' The builder derives INSERT, UPDATE and DELETE commands from the adapter's select command, so
    ''' the adapter must be an NpgsqlDataAdapter with a SelectCommand.
    ''' </summary>
    Protected Overrides Function GetApropiateCommandBulider(ByRef DataAdapter As DbDataAdapter) As DbCommandBuilder
        Return New Npgsql.NpgsqlCommandBuilder(CType(DataAdapter, Npgsql.NpgsqlDataAdapter))
    End Function

    Public Overrides Function GetApropiateConexion() As DbConnection
        Return New Npgsql.NpgsqlConnection
    End Function

    ''' <summary>
    ''' Returns Nothing because BeginTransaction runs the transaction as SQL statements instead of
    ''' creating a DbTransaction object.
    ''' </summary>
    Protected Overrides Function GetApropiateTransaction() As DbTransaction
        Return Nothing
    End Function

    Public Overrides Function MaxIntValue() As Long
        Return MyBase.MaxIntValue()
    End Function

    ''' <summary>
    ''' Asks the server for its current timestamp. If the query or the conversion of field 0 to Date
    ''' throws, the local clock of this machine is returned instead, so the value can come from
    ''' either clock.
    ''' </summary>
    Public Overrides Function Now() As Date
        Try
            Return New _Comunes.cSelect_(Me, "SELECT NOW()").Campo(0)
        Catch ex As Exception
            Return DateTime.Now
        End Try
    End Function

    ''' <summary>
    ''' Queried once with current_database() and kept in m_BDName for later calls. Errors from the
    ''' query are not caught here.
    ''' </summary>
    Public Overrides Function BDName() As String
        If m_BDName Is Nothing Then
            Dim aSelect As New _Comunes.cSelect_(Me, "SELECT current_database()")
            m_BDName = aSelect.Campo(0)
        End If
        Return m_BDName
    End Function

    'NO FUNCIONA..  Mirar documentación de todos modos el tema de la coherencia viene dado por parámetros modificables para evitar el acceso simultaneo a ciertos archivos.
    Public Overrides Function TransaccionEnCurso() As Data.Common.DbTransaction
        Return MyBase.TransaccionEnCurso()
    End Function

    ''' <summary>
    ''' The transaction lives only in the server session. Every command until CommitTransaction or
    ''' rollbacktransaction must therefore go through the same connection held in mdbconnection.
    ''' </summary>
    Public Overrides Sub BeginTransaction()
        EjecutarComando("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf & " BEGIN TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
    End Sub

    Public Overrides Sub CommitTransaction()
        Try
            ' An error from COMMIT is reported as any other, since the changes are then lost.
            EjecutarComando("COMMIT", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception
            TrataExcepcion(ex)
        End Try
    End Sub

    Public Overrides Sub rollbacktransaction()
        Try
            ' Any error from ROLLBACK is swallowed.
            EjecutarComando("ROLLBACK", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function type() As String
        Return POSTGRESQL
    End Function

    ''' <summary>
    ''' Reports case sensitivity, yet the metadata lookups below still compare names through UPPER
    ''' or LOWER.
    ''' </summary>
    Public Overrides Function CaseSensitive() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' SHOW SERVER_VERSION returns only the version number text. It is cached in m_Version after
    ''' the first call.
    ''' </summary>
    Public Overrides Function version() As String
        If m_Version IsNot Nothing Then Return m_Version
        Dim sql As String = "SHOW SERVER_VERSION"
        Dim aselect As New _Comunes.cSelect_(Me, sql)
        m_Version = aselect.Campo(0).ToString
  
        Return m_Version
    End Function

    ' Cached apart from m_Version, which holds the short version.
    Protected m_VersionFull As String = Nothing

    ''' <summary>
    ''' VERSION() returns the full descriptive string, which includes build and platform details.
    ''' </summary>
    Public Overrides Function versionFull() As String
        If m_VersionFull IsNot Nothing Then Return m_VersionFull
        Dim sql As String = "SELECT VERSION()"
        Dim aselect As New _Comunes.cSelect_(Me, sql)
        m_VersionFull = aselect.Campo(0).ToString

        Return m_VersionFull
    End Function

    ''' <summary>
    ''' current_schema() gives the first schema in search_path that exists. Unlike BDName, there is
    ''' no cache check, so each call runs the query again.
    ''' </summary>
    Protected Overrides Sub pGetSchemaName()
        Dim sql As String = "SELECT CURRENT_SCHEMA()"

        Dim aselect As New _Comunes.cSelect_(Me, sql)
        m_SchemaName = aselect.Campo(0).ToString
    End Sub

    '26/04/2012 Añado --
    Public Overrides Function TraceaParametro(ByVal Clave As String, ByVal aParam As Object) As String
        ' Builds one trace line per parameter. Each line is prefixed with a newline and the SQL
        ' comment marker, so appending it to a traced statement keeps the statement runnable. For
        ' example, a key "id" with a null value gives a new line with "-- id=NULL;". A DbParameter
        ' uses its own ParameterName with "=", and any other object uses Clave with ":=". A
        ' failure returns the exception message in place of the trace.
        Try
            Dim opL As String = "-- "

            ' The null checks come before the TypeOf test, because a Nothing value would reach
            ' aParam.ToString below and throw.
            If aParam Is System.DBNull.Value OrElse aParam Is Nothing Then
                opL &= Clave & "=NULL" & ";"
            ElseIf TypeOf aParam Is System.Data.Common.DbParameter Then
                Dim aPR As DbParameter = aParam
                opL &= aPR.ParameterName & "="
                If aPR.Value Is System.DBNull.Value OrElse aPR.Value Is Nothing Then
                    opL &= "NULL;"
                Else
                    ' Not IsNumeric is True for non-numeric values, which is the same flag the
                    ' metadata queries pass when they want a quoted literal.
                    opL &= cUtilCadena.SQL(aPR.Value.ToString, Not IsNumeric(aPR.Value), -1)
                End If
            Else
                opL &= Clave & ":=" & cUtilCadena.SQL(aParam.ToString, Not IsNumeric(aParam), -1)
            End If

            Return vbCrLf & opL
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Gives no declaration text for any parameter. It is Overridable, so a subclass can supply
    ''' one.
    ''' </summary>
    Protected Overridable Function TraceaParametro_GetDeclareType(ByVal P As System.Data.Common.DbParameter) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Routes any exception from pGuardarArchivo to TrataExcepcion and reports it as False instead
    ''' of letting it propagate.
    ''' </summary>
    Public Overrides Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
        Try
            Return pGuardarArchivo(TableName, FieldName, WhereCond, buffer)
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function

    Public Overloads Overrides Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String) As Boolean
        Return MyBase.GuardarArchivo(TableName, FieldName, WhereCond, RutaFichero)
    End Function

    Protected Overrides Function pGuardarArchivo(ByVal tableName As String, ByVal fieldName As String, ByVal whereCond As String, ByRef buffer() As Byte) As Boolean
        Return MyBase.pGuardarArchivo(tableName, fieldName, whereCond, buffer)
    End Function

    Public Overrides Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String,
                                          ByRef Buffer() As Byte, Optional ByVal timeout As Integer = -1) As Boolean
        Return MyBase.LeerArchivo(TableName, FieldName, WhereCond, Buffer, timeout)
    End Function

    ''' <summary>
    ''' Returns length() of the field in the first row returned, which for a bytea column is its
    ''' size in bytes. WhereCond is appended verbatim after the table name, so it has to bring its
    ''' own WHERE keyword. No row gives 0, CampoNumSiExiste is given 0 as its fallback, and an error
    ''' also gives 0.
    ''' </summary>
    Public Overloads Overrides Function ComprobarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Long
        Try
            Dim strSQL As String = "SELECT length(" & FieldName & ") FROM " & TableName & " " & WhereCond
            Dim aSelect As New _Comunes.cSelect_(Me, strSQL)

            If Not aSelect.EOF Then
                Return aSelect.CampoNumSiExiste(0, 0)
            Else
                Return 0
            End If
        Catch ex As Exception
            TrataExcepcion(ex)
            Return 0
        End Try
    End Function

    Public Overrides Function SPECIAL_ListaColumnasParaSQL_cPRoceso(ByVal aTBLName As String) As _Comunes.cSelect_
        ' Lists the columns of the table in the current schema with upper-cased names. ISCOMPUTED
        ' is the constant 0 on every row. The name is lower-cased on both sides, so "Orders" finds
        ' the table orders.
        Dim sql As String = "SELECT UPPER(COLUMN_NAME) AS NAME, " & _
                            " 0 ISCOMPUTED" & _
                            " FROM information_schema.columns " & _
                            " WHERE table_schema=current_schema() AND LOWER(table_name)=" & cUtilCadena.SQL(aTBLName.ToLower, True, -1)
        Return New cSelect_(Me, sql)
    End Function

    Public Overrides Function GetComputedFields(ByVal Tabla As String, ByVal ListOfCampos As String) As _Comunes.cSelect_
        ' Builds a cSelect_ without running any query.
        Return New cSelect_  'TemProcada aún. Existe un SQL propuesto/aceptado en http://wiki.postgresql.org/wiki/Computed_columns

    End Function

    Protected Overrides ReadOnly Property CFD_TABLASYVISTAS() As String
        Get
            ' Base query shared by the table and view listings. The information_schema labels are
            ' mapped to TB and VW, and only the current schema is read. It ends inside the WHERE
            ' clause, so callers append " AND ..." filters and their own ORDER BY.
            Return _
                "Select table_name As TABLE_NAME, " & _
                "Case table_type WHEN 'BASE TABLE' THEN 'TB' WHEN 'VIEW' THEN 'VW' END AS TABLE_TYPE " & _
                "From information_schema.tables Where (table_type = 'BASE TABLE' or table_type = 'VIEW') And table_schema in (Select current_schema() From current_user)"
            'Creo que no devuelve vistas de sistema ni de catalogo de BBDD postgres
        End Get
    End Property

    Protected Overrides ReadOnly Property CFD_COLUMNAS() As String
        Get
            ' Also ends inside a WHERE clause for AND filters to be appended. The trailing *
            ' repeats every information_schema column after the four named ones.
            Return "select column_name, data_type, character_maximum_length, table_name, * from information_schema.columns where table_schema in(select current_schema() from current_user)"
            'Creo que no devuelve vistas de sistema ni del esquema de catálogo de la BBDD postgres
        End Get
    End Property

    Public Overrides Function ObtenerTablasYVistas() As _Comunes.cSelect_
        Dim sql As String = CFD_TABLASYVISTAS
        Return New _Comunes.cSelect_(Me, sql)
    End Function
    Public Overrides Function ObtenerTablasYVistasXCadena(ByVal pattern As String) As _Comunes.cSelect_
        ' The pattern is upper-cased, trimmed and passed through cUtilCadena.SQL with False. The %
        ' wildcards and quotes are then added here, so the text matches anywhere within
        ' UPPER(table_name).
        Dim sql As String = CFD_TABLASYVISTAS & " AND UPPER(table_name) LIKE '%" & cUtilCadena.SQL(pattern.ToUpper.Trim, False, -1) & "%' ORDER BY table_name"

        Return New _Comunes.cSelect_(Me, sql)
    End Function
    Public Overrides Function ObtenerTablas() As _Comunes.cSelect_
        ' Narrows the shared query to base tables. The views variant below appends the same kind
        ' of filter.
        Dim sql As String = CFD_TABLASYVISTAS & " AND table_type = 'BASE TABLE' ORDER BY table_name"

        Return New _Comunes.cSelect_(Me, sql)
    End Function
    Public Overrides Function ObtenerVistas() As _Comunes.cSelect_
        Dim sql As String = CFD_TABLASYVISTAS & " AND table_type = 'VIEW' ORDER BY table_name"

        Return New _Comunes.cSelect_(Me, sql)
    End Function

    Public Overrides Function ObtenerColumnasDeTabla(ByVal nbtabla As String) As _Comunes.cSelect_
        ' Upper-casing both sides makes the table match independent of case, and spaces around
        ' nbtabla are trimmed.
        Dim sql As String = CFD_COLUMNAS & " AND UPPER(table_name) = " & cUtilCadena.SQL(nbtabla.ToUpper.Trim, True, -1) & " ORDER BY COLUMN_NAME"
        Return New _Comunes.cSelect_(Me, sql)
    End Function
    Public Overrides Function ObtenerColumnasDeTablaXCadena(ByVal nbtabla As String, ByVal pattern As String) As _Comunes.cSelect_
        Dim sql As String = CFD_COLUMNAS & " AND UPPER(table_name) = " & cUtilCadena.SQL(nbtabla.ToUpper.Trim, True, -1) & " AND UPPER(COLUMN_NAME) like '%" & cUtilCadena.SQL(pattern.ToUpper.Trim, False, -1) & "%' ORDER BY COLUMN_NAME"
        Return New _Comunes.cSelect_(Me, sql)
    End Function

    Default Public Overloads Overrides ReadOnly Property ExisteTabla(ByVal Nombre As String) As Boolean
        Get
            ''Si TABLE_NAME no existe la tabla o es accedida por un usuario que no sea el propietario
            Try
                ' Default property, so db("name") performs this check. information_schema.tables
                ' is searched across every visible schema, not only the current one, so a table of
                ' the same name elsewhere also counts. Quotes are doubled to keep the name inside
                ' the literal, and any query error reads as False.
                Dim aselect As New cSelect_(Me, "SELECT TABLE_NAME FROM information_schema.tables WHERE UPPER(TABLE_NAME)='" & Nombre.ToUpper.Trim.Replace("'", "''") & "'")

                Return Not aselect.EOF
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ExisteElProcedimiento(ByVal Nombre As String) As Boolean
        Get
            ''Si TABLE_NAME no existe la tabla o es accedida por un usuario que no sea el propietario
            Try
                ' pg_proc is searched across all schemas. ExisteLaFuncion uses the same query, so
                ' procedures and functions are not told apart.
                Dim aselect As New cSelect_(Me, "SELECT proname FROM pg_proc WHERE UPPER(proname)='" & Nombre.ToUpper.Trim.Replace("'", "''") & "'")

                Return Not aselect.EOF
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property ExisteLaFuncion(ByVal Nombre As String) As Boolean
        Get
            ''Si TABLE_NAME no existe la tabla o es accedida por un usuario que no sea el propietario
            Try
                Dim aselect As New cSelect_(Me, "SELECT proname FROM pg_proc WHERE UPPER(proname)='" & Nombre.ToUpper.Trim.Replace("'", "''") & "'")

                Return Not aselect.EOF
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    'Especificar tipo: P U/FUNCTION K FUNCTION(/SP)
    Private ReadOnly Property pExisteElObjeto(ByVal Nombre As String, Optional ByVal Tipo As String = "") As Boolean
        Get
            ''Si TABLE_NAME no existe la tabla o es accedida por un usuario que no sea el propietario
            Try
                Dim aselect As New cSelect_(Me, "SELECT proname FROM pg_proc WHERE UPPER(proname)='" & Nombre.ToUpper.Trim.Replace("'", "''") & "'")

                Return Not aselect.EOF
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ExisteColumna(ByVal Columna As String, ByVal EnTabla As String) As Boolean
        Get
            Try
                'ESTO NO FUNCIONA SI LA TABLA NO ES PROPIEDAD DEL USUARIO DE LA CONEXION O NO ES USADA
                Dim aselect As New _Comunes.cSelect_(Me, "SELECT COLUMN_NAME FROM information_schema.columns WHERE UPPER(TABLE_NAME)='" & EnTabla.ToUpper.Trim.Replace("'", "''") & "' AND UPPER(COLUMN_NAME)='" & Columna.ToUpper.Trim.Replace("'", "''") & "'")
                Return Not aselect.EOF
            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    Public Overrides Function Declare_BINARY_Column() As String
        ' Binaries are kept as bytea, the type GetApropiateBufferParameter sends.
        Return "BYTEA"
    End Function

    Public Overrides ReadOnly Property TamanioMaximoNombre() As Integer
        Get
            ' PostgreSQL's default identifier limit is 63 bytes, and the server truncates longer
            ' names.
            Return 63
        End Get
    End Property

End Class
