' Adapts the generic database layer to SQL Server. It builds SqlClient connections, commands,
' adapters and parameters, and writes T-SQL for catalog lookups, existence checks, transactions
' and column DDL. Results are read through cSelect_, which is created with this instance and a SQL
' string. Call Abrir first, because commands and adapters bind to the stored mdbconnection.
' Database name, version and schema are fetched once and cached, and transactions are plain T-SQL
' statements on that same connection rather than DbTransaction objects.
Imports System.Data.Common

''' <summary>
''' BD SqlServer
''' </summary>
<Serializable()>
Public Class cBDSqlServer
    Inherits cbasedatos


    ''' <summary>
    ''' Only hands the connection string to the base constructor; no connection is opened until
    ''' Abrir is called.
    ''' </summary>
    Public Sub New(ByVal acadenaconexion As cConexionString)
        MyBase.New(acadenaconexion)
    End Sub

    ''' <summary>
    ''' Obtiene el nombre de la base de datos actual ( From Table).
    ''' </summary>
    ''' <returns>Nombre de la base de datos actual</returns>        
    Public Overrides Function BDName() As String
        ' Runs DB_NAME() on first call and caches the first column of the result in m_BDName;
        ' later calls return the cache without querying.
        If m_BDName Is Nothing Then
            Dim ds As New cSelect_(Me, "SELECT DB_NAME()")
            m_BDName = ds.Campo(0)
        End If
        Return m_BDName
    End Function

    Public Overrides Function type() As String
        Return cbasedatos.SQLSERVER
    End Function

    ''' <summary>
    ''' Reports case-insensitive without checking the server or database collation.
    ''' </summary>
    Public Overrides Function CaseSensitive() As Boolean
        Return False
    End Function


    Public Overrides Function version() As String
        Dim ver As String
        Dim vercompleta As String = versionFull()
        ' Keeps the text before the first dot, so "10.00.2531.00" gives "10", which the Select
        ' maps to "2008"; a string with no dot makes IndexOf return -1, and Substring then throws.
        ver = vercompleta.Substring(0, vercompleta.IndexOf("."))
        ' Major number 7 and any unmapped value, such as "15", are returned unchanged; 8 through
        ' 14 become release years.
        Select Case ver
            Case "7"
                version = ver
            Case "8" : version = "2000"
            Case "9" : version = "2005"
            Case "10" : version = "2008"
            Case "11" : version = "2012"
            Case "12" : version = "2014"
            Case "13" : version = "2016"
            Case "14" : version = "2017"
            Case Else : version = ver
        End Select
    End Function


    Public Overrides Function SchemaName() As String
        ' The schema is filled lazily by pGetSchemaName on first use and then cached.
        If m_SchemaName Is Nothing Then Me.pGetSchemaName()
        Return m_SchemaName
    End Function

    ''' <summary>
    ''' Obtiene la versión completa del servidor de base de datos.
    ''' </summary>
    ''' <returns>Versión de servidor</returns>
    ''' <remarks>Ejemplos: 
    ''' <br/>9.00.3054.00 (2005)
    ''' <br/>10.00.2531.00 (2008)</remarks>
    Public Overrides Function versionFull() As String
        ' ServerProperty('ProductVersion') is cast to nvarchar so the cached value is text that
        ' version() can split at the first dot.
        If m_Version Is Nothing Then
            Dim Cmd As String = "SELECT CAST(serverproperty('ProductVersion') AS nvarchar)"
            Dim ds As New cSelect_(Me, Cmd)
            m_Version = ds.Campo(0).ToString
        End If
        Return m_Version
    End Function

    ''' <summary>
    ''' Obtiene el esquema de la base de datos actual.
    ''' </summary>
    Protected Overrides Sub pGetSchemaName()
        ' SCHEMA_NAME() without an argument returns the default schema of the current user.
        Dim Cmd As String = "SELECT SCHEMA_NAME()"
        Dim ds As New cSelect_(Me, Cmd)
        m_SchemaName = ds.Campo(0).ToString
    End Sub

    Public Overrides Function SPECIAL_ListaColumnasParaSQL_cPRoceso(ByVal aTBLName As String) As cSelect_
        Dim txtSql As String
        ' Lists each column of the named table with its ISCOMPUTED flag from the
        ' sysobjects/syscolumns catalogs, leaving out columns whose XTYPE is 37 and any column
        ' named AGENDA.
        txtSql = "SELECT syscolumns.NAME,  syscolumns.ISCOMPUTED " _
                    & " FROM sysobjects " _
                    & " JOIN syscolumns ON syscolumns.ID=sysobjects.ID" _
                    & " WHERE sysobjects.NAME=" & SQL(aTBLName) _
                    & " AND syscolumns.XTYPE NOT IN (37) " _
                    & " AND syscolumns.NAME <> 'AGENDA'"
        Return New cSelect_(Me, txtSql)
    End Function




    'Meter aqui el soybdLog 
    'y reestablecerlo a True para evitar el ciclo
    Protected Overrides ReadOnly Property AbrirBaseDeDatosParaLogs() As cbasedatos

        Get
            ' A log instance returns itself, so asking a log connection for its own log connection
            ' never creates another one.
            If m_soybdlog Then
                Return Me
            End If
            ' Opens a second connection with the same connection string, marked as the log
            ' instance to stop recursion; any exception while building or opening it falls back to
            ' this same connection.
            Try
                Dim bd As New cBDSqlServer(Me.ConnectionString)
                bd.m_soybdlog = True
                bd.Abrir()
                Return bd
            Catch ex As Exception
                'si pasa algo buscando la forma de solucionarlo, volvemos a usar la propia conexion
                Return Me
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Conexion is ByRef, so a connection created here replaces the caller's Nothing; it also
    ''' becomes mdbconnection, which the commands and adapters below bind to.
    ''' </summary>
    Public Overrides Function Abrir(ByRef Conexion As System.Data.Common.DbConnection) As Boolean
        Try
            m_exception = Nothing
            If Conexion Is Nothing Then
                Conexion = New SqlClient.SqlConnection(m_cadenaconexion.ToString)
            End If

            ' An already open connection is reused as is; only a closed one gets its connection
            ' string reset from m_cadenaconexion and is opened.
            If Conexion.State = ConnectionState.Closed Then
                Conexion.ConnectionString = m_cadenaconexion.ToString
                Conexion.Open()
            End If

            Me.mdbconnection = Conexion
            ' The result comes from Conectado; exceptions go to TrataExcepcion and make the result
            ' False.
            Abrir = Conectado

        Catch ex As Exception
            Call TrataExcepcion(ex)
            Abrir = False
        End Try
    End Function

    Public Overrides Function Abrir() As Boolean
        Try
            m_exception = Nothing

            ' Starts from a new, empty SqlConnection; because it is not Nothing but Closed, the
            ' overload above sets its connection string before opening it.
            Return Abrir(New SqlClient.SqlConnection())
        Catch ex As Exception
            Call TrataExcepcion(ex)
            Abrir = False
        End Try
    End Function

    Public Overrides Sub ClearPool()
        If Not mdbconnection Is Nothing Then
            ' Empties the SqlClient pool this connection belongs to, so pooled connections with
            ' the same connection string are discarded rather than reused.
            SqlClient.SqlConnection.ClearPool(mdbconnection)
        End If
    End Sub


    ''' <summary>
    ''' Abre una select y devuelve un DataTable.
    ''' </summary>
    ''' <param name="txtSql"> Sentencia SQL a ejecutar</param>
    ''' <param name="TimeOut">Segundos de espera para obtener respuesta del servidor. Si se deja en blanco (-1), utilizará GetSegundosEsperaDefecto.</param>
    ''' <param name="ForzarRollback">Si es cierto, se devuelve la transacción atras. Util en operaciones de test.</param>
    ''' <param name="Tipo">Indica si el objeto creador de la instancia es de usuario o del sistema. Es útil para tenerlo en cuenta en los logs.</param>
    ''' <param name="Info">Información adicional del objeto creador de la instancia. Se puede usar para añadir los objetos llamador / llamado.</param>
    ''' <param name="parametros">Diccionario de parámetros a enviar a la base de datos.</param>
    Public Overrides Function AbrirSelect(ByVal txtSql As String, ByVal TimeOut As Integer, ByVal ForzarRollback As Boolean, ByVal Tipo As CDebugItem.eTipoCodigo, ByVal Info As String, ByVal parametros As IDictionary) As System.Data.DataTable
        ' The SET statement stays in effect for the rest of the session, so later statements on
        ' this connection also read uncommitted data until the level is changed.
        If IsolationLevelNoLock Then
            Return MyBase.AbrirSelect("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf & txtSql, TimeOut, ForzarRollback, Tipo, Info, parametros)
        Else
            Return MyBase.AbrirSelect(txtSql, TimeOut, ForzarRollback, Tipo, Info, parametros)
        End If
    End Function

    Public Overrides Function MaxIntValue() As Long
        ' 2147483647 is the upper bound of the SQL Server INT type that Declare_INT_Column uses.
        MaxIntValue = Int32.MaxValue
    End Function


    Public Overloads Overrides Sub AddParameter(ByVal cmd As Data.Common.DbCommand, ByVal nombre As String, ByVal value As Object)
        ' Adds "@" only when it is missing, so "id" and "@id" both become "@id"; Nothing is sent
        ' as DBNull.Value, and AddWithValue infers the SQL type from the value.
        CType(cmd, SqlClient.SqlCommand).Parameters.AddWithValue(If(nombre.StartsWith("@"), String.Empty, "@") & nombre, IIf(value Is Nothing, DBNull.Value, value))
    End Sub

    Public Overrides Sub DataAdapter_CommandTimeOut(ByVal da As System.Data.Common.DataAdapter, ByVal timeout As Integer)
        ' Only the SelectCommand gets the timeout, and the cast requires a SqlDataAdapter.
        CType(da, SqlClient.SqlDataAdapter).SelectCommand.CommandTimeout = timeout
    End Sub

    Public Overrides Sub DataAdapter_FillDataTable(ByVal da As System.Data.Common.DataAdapter, ByVal dt As System.Data.DataTable)
        CType(da, SqlClient.SqlDataAdapter).Fill(dt)
    End Sub

    'Sirve para crear un DataAdapter del tipo de la base de datos a la que se quiere atacar.
    'Por defecto es un SQLServerDataAdapter
    Protected Overrides Function GetApropiateDataAdapter(Optional ByVal TxtSql As String = "") As System.Data.Common.DbDataAdapter
        ' Adapters built from text use mdbconnection as it is at call time, so Abrir must have run
        ' before this.
        If IsNull(TxtSql) Then
            GetApropiateDataAdapter = New SqlClient.SqlDataAdapter()
        Else
            GetApropiateDataAdapter = New SqlClient.SqlDataAdapter(TxtSql, CType(mdbconnection, SqlClient.SqlConnection))
        End If
    End Function
    Protected Overrides Function GetApropiateDataAdapter(ByVal aDBComand As Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        If aDBComand Is Nothing Then
            Return GetApropiateDataAdapter("")
        Else
            ' The adapter keeps the command's own connection and transaction; any command that is
            ' not a SqlCommand fails the cast with InvalidCastException.
            Return New SqlClient.SqlDataAdapter(CType(aDBComand, SqlClient.SqlCommand))
        End If

    End Function


    'Sirve para crear  un Comando  del tipo de la base de datos a la que se quiere atacar.
    'Por defecto es un SQLServerComand
    Public Overrides Function GetApropiateCommand(ByVal TxtSql As String, Optional ByVal Transaction As Data.Common.DbTransaction = Nothing _
                                                    ) As System.Data.Common.DbCommand
        ' Binding to mdbconnection runs the command on the connection opened by Abrir; a
        ' transaction from another provider fails the SqlTransaction cast.
        If Transaction Is Nothing Then
            GetApropiateCommand = New SqlClient.SqlCommand(TxtSql, CType(mdbconnection, SqlClient.SqlConnection))
        Else
            GetApropiateCommand = New SqlClient.SqlCommand(TxtSql, CType(mdbconnection, SqlClient.SqlConnection), CType(Transaction, SqlClient.SqlTransaction))
        End If
    End Function

    Protected Overrides Function GetApropiateBufferParameter(ByVal NombreParametro As String) As System.Data.Common.DbParameter
        ' A binary parameter typed as Image, which pGuardarArchivo uses to send file bytes as
        ' @BUFFERIMG.
        Return New SqlClient.SqlParameter(NombreParametro, SqlDbType.Image)
    End Function
    Protected Overrides Function GetApropiateCommandBulider(ByRef DataAdapter As DbDataAdapter) As System.Data.Common.DbCommandBuilder
        ' The builder derives insert, update and delete commands from the adapter's select
        ' command.
        GetApropiateCommandBulider = New SqlClient.SqlCommandBuilder(CType(DataAdapter, SqlClient.SqlDataAdapter))
    End Function

    'Sirve para crear  una conexion del tipo de la base de datos a la que se quiere atacar.
    'Por defecto es un SQLServerConnection
    Public Overrides Function GetApropiateConexion() As System.Data.Common.DbConnection
        ' Returns an unopened connection with no connection string; Abrir supplies one.
        Return New SqlClient.SqlConnection
    End Function

    Protected Overrides Function GetApropiateTransaction() As System.Data.Common.DbTransaction
        ' No DbTransaction object is handed out; BeginTransaction, CommitTransaction and
        ' rollbacktransaction manage the transaction with T-SQL text on the open connection.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sirve para trazar un parámetro para debug.
    ''' </summary>
    ''' <param name="Clave">Nombre del parámetro</param>
    ''' <param name="aParam">DbParameter del parámetro.</param>
    ''' <returns>String. Sentencias Sql del parámetro.</returns>
    Public Overrides Function TraceaParametro(ByVal Clave As String, ByVal aParam As Object) As String
        Try
            ' Builds a DECLARE line and a SET line, joined by a line break, for pasting into a
            ' script; for Clave "X" and Nothing the result is " DECLARE @X AS ?" then " SET
            ' @X=NULL;".
            Dim Sqlval As String = " DECLARE @"
            Dim SqlPar As String = " SET @"
            'NOS HA PASADO UN NULL
            If aParam Is DBNull.Value OrElse aParam Is Nothing Then
                Sqlval &= Clave & " AS ?"
                SqlPar &= Clave & "=NULL;"
            ElseIf TypeOf (aParam) Is DbParameter Then
                Dim p As DbParameter = aParam
                Sqlval &= p.ParameterName & " AS " & TraceaParametro_GetDeclareType(p)
                SqlPar &= p.ParameterName & "="
                If p.Value Is DBNull.Value OrElse p.Value Is Nothing Then
                    SqlPar &= "NULL;"
                Else
                    ' The second argument of SQL is True for non-numeric values and False for
                    ' numeric ones.
                    SqlPar &= SQL(p.Value.ToString, Not IsNumeric(p.Value))
                End If
            Else
                Sqlval &= Clave & " AS ?"
                SqlPar &= Clave & "=" & SQL(aParam.ToString, Not IsNumeric(aParam))
            End If
            Return Sqlval & vbCrLf & SqlPar
        Catch ex As Exception
            ' Any failure returns the exception message in place of SQL, so tracing never throws.
            Return ex.Message
        End Try
    End Function

    Protected Overridable Function TraceaParametro_GetDeclareType(ByVal P As DbParameter) As String
        Try
            ' Mapped types end in a semicolon, while unmapped types give a bare "?" and a missing
            ' parameter gives " ?".
            If P Is Nothing Then Return " ?"
            Select Case P.DbType
                ' Every signed and unsigned integer width, 64-bit included, is declared as INT.
                Case DbType.Int16,
                    DbType.Int32,
                    DbType.Int64,
                    DbType.UInt16,
                    DbType.UInt32,
                    DbType.UInt64
                    Return "INT;"
                Case DbType.Single
                    Return "REAL;"
                Case DbType.Currency,
                    DbType.VarNumeric
                    If Not P.Value Is Nothing Then
                        ' Precision is the value's text length plus 3, with scale 2: a value
                        ' printed as "123.45" has six characters and gives NUMERIC(9,2).
                        Return "NUMERIC(" & P.Value.ToString.Length + 3 & ",2);"
                    Else
                        Return "NUMERIC(3,2);"
                    End If
                Case DbType.String,
                     DbType.StringFixedLength
                    If Not P.Value Is Nothing Then
                        ' Length is the text length plus one, so "abc" gives VARCHAR(4); a Nothing
                        ' value gives VARCHAR(1).
                        Return "VARCHAR(" & P.Value.ToString.Length + 1 & ");"
                    Else
                        Return "VARCHAR(1);"
                    End If
                Case Else
                    Return "?"
            End Select
        Catch ex As Exception
            ' Errors yield an empty type text instead of an exception.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Obtiene true si la tabla indicada por Nombre existe en la bd.
    ''' </summary>
    ''' <param name="Nombre">Nombre a comprobar</param>
    Default Public Overrides ReadOnly Property ExisteTabla(ByVal Nombre As String) As Boolean
        Get
            ' This is the default property, so indexing the instance by a name, as in
            ' bd("CLIENTES"), checks for a user table (type "U"); query errors give False.
            Try
                ExisteTabla = pExisteElObjeto(Nombre, "U")
                Exit Property
            Catch ex As Exception
            End Try
            ExisteTabla = False
        End Get
    End Property

    ''' <summary>
    ''' Obtiene true si la vista indicada por Nombre existe en la bd.
    ''' </summary>
    ''' <param name="Nombre">Nombre a comprobar</param>
    Public Overloads Overrides ReadOnly Property ExisteVista(ByVal Nombre As String) As Boolean
        Get
            Try
                ' Type "V" restricts the match to views.
                ExisteVista = pExisteElObjeto(Nombre, "V")
                Exit Property
            Catch ex As Exception
            End Try
            ExisteVista = False
        End Get
    End Property
    ''' <summary>
    ''' Obtiene true si el procedimiento indicado por Nombre existe en la bd.
    ''' </summary>
    ''' <param name="Nombre">Nombre a comprobar</param>    
    Public Overloads Overrides ReadOnly Property ExisteElProcedimiento(ByVal Nombre As String) As Boolean
        Get
            Try
                ' Type "P" restricts the match to stored procedures.
                ExisteElProcedimiento = pExisteElObjeto(Nombre, "P")
                Exit Property
            Catch ex As Exception
            End Try
            ExisteElProcedimiento = False
        End Get
    End Property
    ''' <summary>
    ''' Obtiene true si la función indicada por Nombre existe en la bd.
    ''' </summary>  
    ''' <param name="Nombre">Nombre a comprobar</param>
    Public Overloads Overrides ReadOnly Property ExisteLaFuncion(ByVal Nombre As String) As Boolean
        Get
            Try
                ' Type "FN" matches scalar functions only; table-valued functions carry other
                ' sysobjects types.
                ExisteLaFuncion = pExisteElObjeto(Nombre, "FN")
                Exit Property
            Catch
            End Try
            ExisteLaFuncion = False
        End Get
    End Property

    Private ReadOnly Property pExisteElObjeto(ByVal Nombre As String, Optional ByVal Tipo As String = "") As Boolean
        Get
            Try
                ' Both sides are upper-cased, so the comparison ignores case; the input is trimmed
                ' and its single quotes are doubled, and an empty Tipo drops the TYPE filter so
                ' any object kind matches.
                Dim sel As New cSelect_(Me, "SELECT NAME FROM SYSOBJECTS WHERE UPPER(NAME)='" & Nombre.ToUpper.Trim.Replace("'", "''") & "' " & IIf(Tipo = "", "", " AND TYPE='" & Tipo & "'").ToString)
                ' True when at least one row came back; any failure while querying gives False.
                Return Not sel.EOF
            Catch
            End Try
            Return False
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ExisteColumna(ByVal Columna As String, ByVal EnTabla As String) As Boolean
        Get
            Try
                ' WHERE 1=0 returns no rows, yet the column and table must still resolve, so the
                ' probe succeeds only when both exist. Any exception is taken as not found, and
                ' the names are concatenated as given.
                Dim txtSql As String = "SELECT TOP 1 " & Columna & " FROM " & EnTabla & " WHERE 1=0"
                Dim ds As New cSelect_(Me, txtSql)
                ds.Close()
                Return True
            Catch
            End Try
            Return False
        End Get
    End Property


    Public Overrides Function GetComputedFields(ByVal Tabla As String, ByVal ListOfCampos As String) As cSelect_
        Dim txtsql As String
        ' ListOfCampos is placed inside IN (...) as given, so it must already be a quoted,
        ' comma-separated list such as 'A','B'; when IsNull(ListOfCampos) holds, the column filter
        ' is dropped.
        txtsql = "SELECT syscolumns.NAME" _
                  & " FROM sysobjects " _
                  & " JOIN syscolumns ON syscolumns.ID=sysobjects.ID" _
                  & " WHERE " _
                  & "(sysobjects.NAME=" & SQL(Tabla) _
                  & IIf(IsNull(ListOfCampos), String.Empty, _
                        " AND syscolumns.NAME IN (" & ListOfCampos & ")") _
                   & " AND syscolumns.ISCOMPUTED =1) "
        Return New cSelect_(Me, txtsql)
    End Function
    Public Overloads Overrides Sub BeginTransaction()
        ' The isolation level set here persists on the session after the transaction ends, so
        ' later reads on this connection stay READ UNCOMMITTED.
        EjecutarComando("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf & " BEGIN TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
    End Sub

    ''' <summary>
    ''' A failed commit is reported through TrataExcepcion. Rollback errors are swallowed, so
    ''' rollback never throws, even where no transaction is open.
    ''' </summary>
    Public Overloads Overrides Sub CommitTransaction()
        Try
            ' Commits the transaction opened with T-SQL by BeginTransaction on the same
            ' connection.
            EjecutarComando("COMMIT TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception
            TrataExcepcion(ex)
        End Try
    End Sub

    Public Overloads Overrides Sub rollbacktransaction()
        Try
            EjecutarComando("ROLLBACK TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception

        End Try
    End Sub


    Public Overrides Function IncorporarIdentitity(ByVal TxtSql As String) As String

        ' NOCOUNT ON keeps row-count messages out of the results so the caller reads the ID
        ' column, and NOCOUNT is switched off again afterwards; @@IDENTITY holds the last identity
        ' value generated in the session.
        Return " SET NOCOUNT ON " & TxtSql & " SELECT @@IDENTITY AS ID  " & " SET NOCOUNT OFF "

    End Function



    '------------------------------------------
    'CATALOGO DE BASE DE DATOS-------------
    '------------------------------------------
    Protected Overrides ReadOnly Property CFD_TABLASYVISTAS() As String
        Get
            ' TABLE_TYPE is reported as TB or VW, and any other kind as NULL. WHERE clauses
            ' appended later still test the catalog's own values, such as 'BASE TABLE', because
            ' the alias applies only to the output.
            Return ("SELECT TABLE_NAME, CASE TABLE_TYPE WHEN 'BASE TABLE' THEN 'TB' WHEN 'VIEW' THEN 'VW' END AS 'TABLE_TYPE' FROM INFORMATION_SCHEMA.TABLES")
        End Get
    End Property
    Protected Overrides ReadOnly Property CFD_COLUMNAS() As String
        Get
            ' CHARACTER_MAXIMUM_LENGTH is NULL for non-character types.
            Return ("SELECT COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, TABLE_NAME FROM INFORMATION_SCHEMA.COLUMNS")
        End Get
    End Property


    Public Overrides Function ObtenerTablasYVistas() As cSelect_
        Dim txtsql As String
        txtsql = CFD_TABLASYVISTAS
        ' Returns every table and view with no ORDER BY.
        Return New cSelect_(Me, txtsql)
    End Function
    Public Overrides Function ObtenerTablasYVistasXCadena(ByVal pattern As String) As cSelect_
        Dim txtsql As String
        ' The pattern is upper-cased, trimmed and wrapped in %, so it matches anywhere inside the
        ' upper-cased name: "cli" matches "CLIENTES".
        txtsql = _
            CFD_TABLASYVISTAS & _
            " WHERE UPPER(TABLE_NAME) LIKE '%" & SQL(pattern.ToUpper.Trim, False) & "%'" & _
            " ORDER BY TABLE_NAME"
        Return New cSelect_(Me, txtsql)
    End Function

    Public Overrides Function ObtenerTablas() As cSelect_
        Dim txtSql As String
        ' Filters on the catalog value 'BASE TABLE', not on the TB alias.
        txtSql = CFD_TABLASYVISTAS & "  WHERE TABLE_TYPE='BASE TABLE' ORDER BY TABLE_NAME"
        Return New cSelect_(Me, txtSql)
    End Function
    Public Overrides Function ObtenerVistas() As cSelect_
        Dim txtSql As String
        txtSql = CFD_TABLASYVISTAS & " WHERE TABLE_TYPE='VIEW' ORDER BY TABLE_NAME"
        Return New cSelect_(Me, txtSql)
    End Function
    Public Overrides Function ObtenerColumnasDeTabla(ByVal nbtabla As String) As cSelect_
        Dim txtSql As String
        ' Table names match regardless of case, and rows are sorted by column name.
        txtSql = CFD_COLUMNAS & " WHERE UPPER(TABLE_NAME) =" & SQL(nbtabla.ToUpper.Trim, True) & " ORDER BY COLUMN_NAME"
        Return New cSelect_(Me, txtSql)
    End Function
    Public Overrides Function ObtenerColumnasDeTablaXCadena(ByVal nbtabla As String, ByVal pattern As String) As cSelect_
        Dim txtSql As String
        ' The column pattern is a substring match like the table pattern above, limited to one
        ' table.
        txtSql = _
            CFD_COLUMNAS & _
            " WHERE UPPER(TABLE_NAME) =" & SQL(nbtabla.ToUpper.Trim, True) & _
            " AND UPPER(COLUMN_NAME) like '%" & SQL(pattern.ToUpper.Trim, False) & "%'" & _
            " ORDER BY COLUMN_NAME"
        Return New cSelect_(Me, txtSql)


    End Function
    'MODIFICACIONES DE TABLAS

    Public Overrides Function Declare_INT_Column() As String
        ' The Declare_* functions return SQL Server type text that can be passed as the tipodato
        ' argument of AddColumn.
        Return "INT"
    End Function
    Public Overrides Function Declare_CIBFECHA_Column() As String
        ' CIBFECHA is stored as INT, while CIBFECHAHORA, CIBFECHAHORASEGUNDOS and CIBHORA below
        ' are fixed-width text of 12, 14 and 4 characters.
        Return "INT"
    End Function
    Public Overrides Function Declare_CIBFECHAHORA_Column() As String
        Return "CHAR(12)"
    End Function
    Public Overrides Function Declare_CIBFECHAHORASEGUNDOS_Column() As String
        Return "CHAR(14)"
    End Function
    Public Overrides Function Declare_CIBHORA_Column() As String
        Return "CHAR(4)"
    End Function
    Public Overrides Function Declare_BOOLEAN_Column() As String
        ' Booleans are stored as SMALLINT.
        Return "SMALLINT"
    End Function
    Public Overrides Function Declare_NUMERIC_Column(ByVal Tamano As Integer, ByVal Decimales As Integer) As String
        ' A non-positive Tamano falls back to 30 and a negative Decimales to 0, so (0, -1) gives
        ' NUMERIC(30,0) and (10, 2) gives NUMERIC(10,2).
        Return "NUMERIC(" & IIf(Tamano > 0, Tamano.ToString, "30") & "," _
            & IIf(Decimales >= 0, Decimales.ToString, "0") & ")"
    End Function

    Public Overrides Function Declare_VARCHAR_Column(ByVal Tamano As Integer) As String
        ' A non-positive Tamano gives VARCHAR(255).
        Return "VARCHAR(" & IIf(Tamano > 0, Tamano.ToString, "255") & ")"
    End Function
    Public Overrides Function Declare_CHAR_Column(ByVal Tamano As Integer) As String
        ' A non-positive Tamano gives CHAR(1).
        Return "CHAR(" & IIf(Tamano > 0, Tamano.ToString, "1") & ")"
    End Function
    Public Overrides Function Declare_TEXT_Column() As String
        Return "TEXT"
    End Function
    Public Overrides Function Declare_BINARY_Column() As String
        Return "IMAGE"
    End Function
    Public Overrides Function AddColumn(ByVal tabla As String, ByVal nombre As String, ByVal tipodato As String, ByVal Null As Boolean) As Boolean

        Try
            ' An existing column returns False, the same as a failure, so False does not tell the
            ' two apart.
            If Me.ExisteColumna(nombre, tabla) Then Return (False)
            ' Names are trimmed, upper-cased and bracketed: ("clientes", " nota ", "VARCHAR(50)",
            ' True) gives ALTER TABLE [CLIENTES] ADD [NOTA] VARCHAR(50) NULL.
            Dim strSQL As String = "ALTER TABLE [" & tabla.ToUpper.Trim & "] ADD [" & nombre.ToUpper.Trim & "] " & tipodato & " " & IIf(Null, "NULL", "NOT NULL")

            ' The DDL runs through cSelect_, which is closed at once; errors go to TrataExcepcion
            ' and return False.
            Dim ds As New cSelect_(Me, strSQL)
            ds.Close()
            Return (True)

        Catch ex As System.Exception
            Call TrataExcepcion(ex)
            Return (False)
        End Try
    End Function

    Public Overrides Function DeleteColumn(ByVal tabla As String, ByVal nombre As String) As Boolean
        Try
            ' A missing column counts as success, so repeated calls keep returning True.
            If ExisteColumna(nombre, tabla) = False Then Return (True)
            Dim strSQL As String = "ALTER TABLE [" & tabla.ToUpper.Trim & "] DROP COLUMN [" & nombre.ToUpper.Trim & "]"
            Dim ds As New cSelect_(Me, strSQL)
            ds.Close()
            Return (True)

        Catch ex As System.Exception
            Call TrataExcepcion(ex)
            Return (False)
        End Try
    End Function

    Public Overrides Function CreateTableConPrimaryKey(ByVal tabla As String, ByVal IdColumnName As String) As Boolean
        Try
            ' Returns False both when the table exists and on any error; errors here are not
            ' passed to TrataExcepcion.
            If Me.ExisteTabla(tabla) Then Return (False)
            ' The table name is lower-cased and the key is an INT IDENTITY primary key:
            ' ("Pedidos", "ID") gives CREATE TABLE pedidos(ID INT NOT NULL IDENTITY PRIMARY KEY ).
            Dim strSQL As String = "CREATE TABLE " & tabla.ToLower() & "(" & IdColumnName & " INT NOT NULL IDENTITY PRIMARY KEY" & " )"
            Dim ds As New cSelect_(Me, strSQL)
            ds.Close()
            Return (True)

        Catch ex As Exception
            Return (False)
        End Try
    End Function

    Public Overrides Function CheckTableName(ByVal aNombre As String) As String
        ' Only spaces are replaced: "mi tabla" becomes "mi_tabla".
        Return aNombre.Replace(" ", "_")
    End Function

    Public Overrides Function IsValidColumnName(ByVal name As String) As Boolean
        Return MyBase.IsValidColumnName(name)
    End Function

    Public Overrides Function IsValidTableName(ByVal name As String) As Boolean
        ' Table names are checked with the base column-name rule.
        Return MyBase.IsValidColumnName(name)
    End Function

    Public Overrides ReadOnly Property TamanioMaximoNombre() As Integer
        Get
            ' 128 characters is the SQL Server identifier length limit.
            Return 128
        End Get
    End Property


    Public Overrides Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef Buffer() As Byte, Optional ByVal timeout As Integer = -1) As Boolean
        Try
            ' Exceptions from the base read are reported through TrataExcepcion and become False.
            Return MyBase.LeerArchivo(TableName, FieldName, WhereCond, Buffer, timeout)
        Catch ex As System.Exception
            Call TrataExcepcion(ex)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Comprueba la longitud del archivo. 0 si no existe o si falla; si existe, su tamaño.
    ''' </summary>
    Public Overrides Function ComprobarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Long
        Try
            ' The parts are joined as given, so WhereCond must bring its own WHERE keyword;
            ' DATALENGTH gives the stored byte count, and only the first row is read.
            Dim txtSql As String = "SELECT DATALENGTH(" & FieldName & ") FROM " & _
                  TableName & " " & WhereCond
            Dim ds As New cSelect_(Me, txtSql)
            If Not ds.EOF Then
                Return CLng(ds.CampoNumSiExiste(0, 0))
            Else
                Return 0
            End If
        Catch ex As System.Exception
            Call TrataExcepcion(ex)
            Return 0
        End Try
    End Function

    Protected Overrides Function pGuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
        Dim dbc As DbCommand
        Try
            Dim txtsql As String
            ' The bytes travel as the @BUFFERIMG Image parameter rather than as SQL text;
            ' WhereCond is appended as given and must include WHERE, because without it every row
            ' is updated.
            txtsql = "UPDATE " & TableName & " SET " & FieldName & "=" _
                    & "@BUFFERIMG" & " " & WhereCond
            ' No transaction is passed, so the command runs on mdbconnection, which must already
            ' be open.
            dbc = GetApropiateCommand(txtsql)
            Dim parameter As DbParameter = GetApropiateBufferParameter("@BUFFERIMG")
            dbc.Parameters.Add(parameter)
            dbc.Parameters.Item("@BUFFERIMG").Value = buffer
            ' Returns True however many rows WhereCond matched; errors go to TrataExcepcion and
            ' return False.
            dbc.ExecuteNonQuery()
            pGuardarArchivo = True
        Catch ex As Exception
            Call TrataExcepcion(ex)
            Return (False)
        End Try
    End Function

End Class
