' Implements the cBaseDatos database layer for Oracle with the managed ODP.NET client
' (Oracle.ManagedDataAccess), so every connection, command, adapter and parameter it creates is an
' Oracle type. Abrir stores the open connection in the shared mdbconnection, and the command,
' adapter and query helpers all build on it, so Abrir must run first. Metadata questions are
' answered by queries on Oracle dictionary views run through cSelect_, and the version and schema
' name are cached in base-class fields. Transactions nest by a counter, so only the outermost
' commit or rollback reaches the database. The DDL helpers build ALTER and CREATE statements with
' upper-cased, quoted names and respect Oracle's 30-character identifier limit.
Imports System.Data
Imports System.IO

<Serializable()> _
Public Class cBDOracle
    Inherits cBaseDatos

  ''' <summary>
  ''' Oracle type strings for each abstract column kind; the date and time kinds are plain integer
  ''' NUMBER types of 8, 12, 14 and 4 digits rather than DATE.
  ''' </summary>
  Private Const NUMEROENTERO As String = "NUMBER(10,0)"
  Private Const NUMERODECIMAL As String = "NUMBER"
  Private Const CADENA As String = "VARCHAR2"
  Private Const TEXTOLARGO As String = "CLOB"
  Private Const BINARIO As String = "BLOB"
  Private Const SINO As String = "NUMBER(1,0)"
  Private Const FECHA As String = "NUMBER(8,0)"
  Private Const FECHAHORA As String = "NUMBER(12,0)"
  Private Const FECHAHORASEGUNDOS As String = "NUMBER(14,0)"
  Private Const HORA As String = "NUMBER(4,0)"
  Private Const PRECISIONDEC As String = "2"
  Private Const PRECISIONNUM As String = "38"

  Private Const DATOS As String = "DATOS"
  ''' <summary>
  ''' Default VARCHAR2 length that Declare_VARCHAR_Column uses when no positive size is given.
  ''' </summary>
  Private Const TAMCADENA As String = "255"

  ''' <summary>
  ''' Oracle requires a FROM clause on every SELECT, and DUAL is the one-row table used to select
  ''' bare expressions.
  ''' </summary>
  Public Const FROM_DUAL As String = " FROM DUAL "

  Public Sub New(ByVal acadenaconexion As cConexionString)
    MyBase.New(acadenaconexion)
  End Sub

#Region " -- Gestion de la BD -- "

  ''' <summary>
  ''' Log writes get their own connection: a new cBDOracle flagged m_soybdlog is opened and
  ''' returned. An instance that is already the log database returns itself, so this never chains
  ''' further connections. If building or opening the new instance throws, the empty catch falls
  ''' through and this instance is returned instead.
  ''' </summary>
  Protected Overrides ReadOnly Property AbrirBaseDeDatosParaLogs As cbasedatos
    Get
      If m_soybdlog Then
        Return Me
      Else
        Try
          Dim bd As New cBDOracle(ConnectionString)
          bd.m_soybdlog = True
          bd.Abrir()
          Return bd
        Catch ex As Exception
        End Try
      End If
      Return Me
    End Get
  End Property


  ''' <summary>
  ''' Always reports False, and the setter forces the backing field to False whatever value is
  ''' assigned.
  ''' </summary>
  Overrides Property TratamientoDeFicherosAntiguo As Boolean
    Get
      Return False
    End Get
    Set(value As Boolean)
      pTratamientoDeFicherosAntiguo = False
    End Set
  End Property

  ''' <summary>
  ''' Conexion is ByRef, so a connection created here is handed back to the caller. Only a Closed
  ''' connection gets the connection string and is opened; one in any other state is stored as it
  ''' is. Storing it in mdbconnection is what every GetApropiate* helper relies on. On failure
  ''' TrataExcepcion handles the error and the result is False.
  ''' </summary>
  Public Overrides Function Abrir(ByRef Conexion As Data.Common.DbConnection) As Boolean
    Try
      m_exception = Nothing
      If Conexion Is Nothing Then Conexion = New Oracle.ManagedDataAccess.Client.OracleConnection(m_cadenaconexion.ToString())

      If Conexion.State = ConnectionState.Closed Then
        Conexion.ConnectionString = m_cadenaconexion.ToString()
        Conexion.Open()
      End If

      mdbconnection = Conexion
      Return Conectado
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function


  Public Overrides Function Abrir() As Boolean
    Try
      m_exception = Nothing
      ' The fresh connection has no connection string yet; the overload above sets it before
      ' opening.
      Return Abrir(New Oracle.ManagedDataAccess.Client.OracleConnection())
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' The Oracle client rejects a statement that ends in a semicolon, so the SQL is trimmed and one
  ''' trailing semicolon is cut. Example: "SELECT 1 FROM DUAL ; " becomes "SELECT 1 FROM DUAL". Only
  ''' one is removed, so ";;" keeps one.
  ''' </summary>
  Overrides Function TratamientoSQL(ByVal SQL As String) As String
    SQL = SQL.Trim()
    If SQL.EndsWith(";") Then
      Return SQL.Substring(0, SQL.Length - 1)
    End If
    Return SQL
  End Function

  ''' <summary>
  ''' Empties the connection pool of the current connection; before Abrir there is no connection and
  ''' nothing happens.
  ''' </summary>
  Public Overrides Sub ClearPool()
    If mdbconnection IsNot Nothing Then
      Global.Oracle.ManagedDataAccess.Client.OracleConnection.ClearPool(mdbconnection)

      If TypeOf mdbconnection Is Oracle.ManagedDataAccess.Client.OracleConnection Then
        Global.Oracle.ManagedDataAccess.Client.OracleConnection.ClearPool(mdbconnection)
      End If

    End If
  End Sub

#End Region

#Region " -- Añadir parametros. Son nombres con valor solamente sin tipizar -- "

  ''' <summary>
  ''' Oracle bind names take a ":" prefix, and Nothing is sent as DBNull. The cast throws if cmd is
  ''' not an OracleCommand. ODP.NET binds by position unless BindByName is set, and
  ''' GetApropiateCommand does not set it, so parameters must be added in the order their
  ''' placeholders appear.
  ''' </summary>
  Public Overrides Sub AddParameter(ByVal cmd As Data.Common.DbCommand, ByVal nombre As String, ByVal value As Object)
    CType(cmd, Oracle.ManagedDataAccess.Client.OracleCommand).Parameters.Add(":" & nombre, IIf(value Is Nothing, System.DBNull.Value, value))
  End Sub

  ''' <summary>
  ''' Needs an adapter that already has a SelectCommand, such as one built from SQL text.
  ''' </summary>
  Public Overrides Sub DataAdapter_CommandTimeOut(ByVal da As System.Data.Common.DataAdapter, ByVal timeout As Integer)
    CType(da, Oracle.ManagedDataAccess.Client.OracleDataAdapter).SelectCommand.CommandTimeout = timeout
  End Sub

  Public Overrides Sub DataAdapter_FillDataTable(ByVal da As System.Data.Common.DataAdapter, ByVal dt As DataTable)
    CType(da, Oracle.ManagedDataAccess.Client.OracleDataAdapter).Fill(dt)
  End Sub

  ''' <summary>
  ''' An empty string gives a bare adapter with no command. Otherwise the SQL goes through
  ''' TratamientoSQL and runs on mdbconnection, which must already be set by Abrir.
  ''' </summary>
  Protected Overrides Function GetApropiateDataAdapter(Optional ByVal TxtSql As String = "") As Data.Common.DbDataAdapter
    If TxtSql = "" Then Return New Oracle.ManagedDataAccess.Client.OracleDataAdapter()
    Return New Oracle.ManagedDataAccess.Client.OracleDataAdapter(TratamientoSQL(TxtSql), CType(mdbconnection, Oracle.ManagedDataAccess.Client.OracleConnection))
  End Function
  Protected Overrides Function GetApropiateDataAdapter(ByVal aDBComand As Data.Common.DbCommand) As Data.Common.DbDataAdapter
    ' A missing command falls back to the bare adapter rather than failing.
    If aDBComand Is Nothing Then Return GetApropiateDataAdapter("")
    Return New Oracle.ManagedDataAccess.Client.OracleDataAdapter(CType(aDBComand, Oracle.ManagedDataAccess.Client.OracleCommand))
  End Function

  Public Overrides Function GetApropiateCommand(TxtSql As String, Optional ByVal Transaction As System.Data.Common.DbTransaction = Nothing) As Data.Common.DbCommand
    ' The SQL is cleaned by TratamientoSQL, and the command runs on the connection that Abrir
    ' stored.
    Return New Oracle.ManagedDataAccess.Client.OracleCommand(TratamientoSQL(TxtSql), CType(mdbconnection, Oracle.ManagedDataAccess.Client.OracleConnection))
  End Function

  Protected Overrides Function GetApropiateBufferParameter(ByVal NombreParametro As String) As System.Data.Common.DbParameter
    ' Typed as Blob so a byte array is sent as BLOB data; pGuardarArchivo uses it for file
    ' contents.
    Return New Oracle.ManagedDataAccess.Client.OracleParameter(NombreParametro, Global.Oracle.ManagedDataAccess.Client.OracleDbType.Blob)
  End Function

  Protected Overrides Function GetApropiateCommandBulider(ByRef DataAdapter As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
    Return New Oracle.ManagedDataAccess.Client.OracleCommandBuilder(CType(DataAdapter, Oracle.ManagedDataAccess.Client.OracleDataAdapter))
  End Function

  Public Overrides Function GetApropiateConexion() As Data.Common.DbConnection
    Return New Oracle.ManagedDataAccess.Client.OracleConnection()
  End Function

#End Region

  ''' <summary>
  ''' Nested transactions are tracked in mTransaction by BeginTransaction and its counterparts
  ''' instead.
  ''' </summary>
  Protected Overrides Function GetApropiateTransaction() As System.Data.Common.DbTransaction
    Return Nothing
  End Function

  Overrides Function MaxIntValue() As Long
    ' 2147483647 still fits the NUMBER(10,0) used for integer columns.
    Return Int32.MaxValue
  End Function

  Overrides Function Now() As Date
    Try
      ' Reads the server clock through SYSDATE; any failure falls back to the local machine time.
      Return CDate(New cSelect_(Me, "SELECT SYSDATE FROM DUAL").Campo(0))
    Catch ex As Exception
    End Try
    Return DateTime.Now
  End Function

  ''' <summary>
  ''' Queries the current schema name once; later calls return the cached m_BDName.
  ''' </summary>
  Overrides Function BDName() As String
    If m_BDName Is Nothing Then
      Dim oRs As New cSelect_(Me, "SELECT SYS_CONTEXT('USERENV','CURRENT_SCHEMA') FROM DUAL")
      m_BDName = CStr(oRs.Campo(0))
    End If
    Return m_BDName
  End Function

  Overrides Function TransaccionEnCurso() As Data.Common.DbTransaction
    Return mTransaction
  End Function

  ''' <summary>
  ''' Only the first, outermost call opens a database transaction and clears the pending-rollback
  ''' flag. Every call raises the counter that commit and rollback lower, and mdbconnection must be
  ''' open.
  ''' </summary>
  Public Overrides Sub BeginTransaction()
    If mTransaction Is Nothing Then
      mTransaction = mdbconnection.BeginTransaction
      mTransactionRollbackPendiente = False
    End If
    mTransactionCount += 1
  End Sub

  Public Overrides Sub CommitTransaction()
    Try
      If mTransaction Is Nothing Then Exit Sub
      ' The commit happens only when the counter drops to zero. Example: Begin, Begin, Commit
      ' leaves the count at 1 with nothing committed. The second Commit commits, or rolls back
      ' if an inner call rolled back.
      mTransactionCount -= 1
      If mTransactionCount <= 0 Then
        'Estamos en la confirmacion final
        If mTransactionRollbackPendiente Then mTransaction.Rollback() Else mTransaction.Commit()
        mTransaction = Nothing
        mTransactionCount = 0
      End If
    Catch ex As Exception
      ' The failed transaction is over; it is dropped and the error reported.
      mTransaction = Nothing
      mTransactionCount = 0
      TrataExcepcion(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Does nothing when no transaction is open, so extra rollbacks after the outermost one have no
  ''' effect. Example: Begin, Begin, Rollback leaves the count at 1 with the flag set; the next
  ''' Commit brings it to 0 and rolls back.
  ''' </summary>
  Public Overrides Sub rollbacktransaction()
    Try
      If mTransaction Is Nothing Then Exit Sub
      ' As with commit, an inner rollback only decrements the counter, and marks the work so that
      ' the final commit rolls it back. The database rollback runs when the count reaches zero.
      mTransactionCount -= 1
      If mTransactionCount <= 0 Then
        mTransaction.Rollback()
        mTransaction = Nothing
        mTransactionCount = 0
      Else
        mTransactionRollbackPendiente = True
      End If
    Catch ex As Exception
      mTransaction = Nothing
      mTransactionCount = 0
      TrataExcepcion(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the ORACLE type constant inherited from the base class.
  ''' </summary>
  Overrides Function type() As String
    Return ORACLE
  End Function

  Overrides Function CaseSensitive() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Removes "Oracle Database" from the banner, ignoring case, and trims the rest. Major versions
  ''' 11 to 14 collapse to just the number; anything else comes back as the trimmed text. Example:
  ''' "Oracle Database 12c Enterprise Edition ..." becomes "12c Enterprise ..." and then "12".
  ''' CreateTableConPrimaryKey depends on the exact value "11".
  ''' </summary>
  Overrides Function version() As String
    Dim versionCompleto As String = versionFull()
    versionCompleto = Replace(versionCompleto, "Oracle Database", String.Empty, 1, -1, CompareMethod.Text).Trim()
    If versionCompleto.StartsWith("11") Then
      versionCompleto = "11"
    ElseIf versionCompleto.StartsWith("12") Then
      versionCompleto = "12"
    ElseIf versionCompleto.StartsWith("13") Then
      versionCompleto = "13"
    ElseIf versionCompleto.StartsWith("14") Then
      versionCompleto = "14"
    End If
    Return versionCompleto
  End Function

  ''' <summary>
  ''' Cached in m_Version after the first call; the value is the first column of the first v$version
  ''' banner row that starts with "Oracle".
  ''' </summary>
  Overrides Function versionFull() As String
    If m_Version IsNot Nothing Then Return m_Version
    Dim sSql As String = "SELECT * FROM v$version WHERE banner LIKE 'Oracle%'"
    Dim oRs As New cSelect_(Me, sSql)
    m_Version = oRs.Campo(0).ToString
    Return m_Version
  End Function

  ''' <summary>
  ''' Runs the same query as BDName, but stores the result in m_SchemaName and does not check for a
  ''' cached value.
  ''' </summary>
  Protected Overrides Sub pGetSchemaName()
    Dim sSql As String = "SELECT SYS_CONTEXT('USERENV', 'CURRENT_SCHEMA') FROM DUAL"
    Dim oRs As New cSelect_(Me, sSql)
    m_SchemaName = oRs.Campo(0).ToString
  End Sub

#Region " -- PARA CPROCESOS -- "

  ''' <summary>
  ''' ALL_TAB_COLS is used rather than ALL_TAB_COLUMNS so that virtual columns appear, with
  ''' ISCOMPUTED set to 1 for them. A column named AGENDA is always left out, and the table name is
  ''' upper-cased and quoted through cUtilCadena.SQL.
  ''' </summary>
  Public Overrides Function SPECIAL_ListaColumnasParaSQL_cPRoceso(aTBLName As String) As cSelect_
    Dim sql As String = "SELECT UPPER(COLUMN_NAME) NAME, " & _
                        " CASE WHEN VIRTUAL_COLUMN='YES' THEN 1 ELSE 0 END ISCOMPUTED " & _
                        " FROM ALL_TAB_COLS " & _
                        " WHERE UPPER(TABLE_NAME)=" & cUtilCadena.SQL(aTBLName.ToUpper, True, -1) & _
                        " AND UPPER(COLUMN_NAME)<>'AGENDA'"
    Return New cSelect_(Me, sql)
  End Function

  ''' <summary>
  ''' Tabla goes in unquoted and unchanged against UPPER(TABLE_NAME), so callers must pass it in
  ''' upper case. ListOfCampos must already be a comma-separated list of quoted names, which is only
  ''' upper-cased here, e.g. "'a','b'" becomes IN ('A','B'). An empty list returns every virtual
  ''' column of the table.
  ''' </summary>
  Public Overrides Function GetComputedFields(Tabla As String, ListOfCampos As String) As cSelect_
    Return New cSelect_(Me, "SELECT COLUMN_NAME FROM ALL_TAB_COLS " & _
                        " WHERE VIRTUAL_COLUMN='YES' AND UPPER(TABLE_NAME)='" & Tabla & "'" & _
                        If(cUtilCadena.IsNull(ListOfCampos), String.Empty, " AND UPPER(COLUMN_NAME) IN (" & ListOfCampos.ToUpper & ")"))
  End Function

  ''' <summary>
  ''' Builds a two-line trace text, a declaration line and an "exec name:=value" assignment, so a
  ''' statement's parameters can be logged. Null values, DbParameter objects and raw values are
  ''' handled separately. Numeric values are passed to cUtilCadena.SQL with quoting off and
  ''' everything else with it on. Any error comes back as the exception message instead of being
  ''' thrown.
  ''' </summary>
  Public Overrides Function TraceaParametro(Clave As String, aParam As Object) As String
    Try
      Dim sDeclare As String = String.Empty
      Dim sAssig As String = "exec "
      If aParam Is DBNull.Value OrElse aParam Is Nothing Then
        'Creamos el literal
        sDeclare &= Clave & " ?"
        sAssig &= Clave & ":=NULL;"
      ElseIf TypeOf (aParam) Is Data.Common.DbParameter Then
        Dim aParam1 As Data.Common.DbParameter = CType(aParam, Data.Common.DbParameter)
        sDeclare &= aParam1.ParameterName & TraceaParametro_GetDeclareType(aParam1)
        sAssig &= aParam1.ParameterName & ":="
        If aParam1.Value Is DBNull.Value OrElse aParam1.Value Is Nothing Then
          'Creamos el literal
          sAssig &= "NULL;"
        Else
          sAssig &= cUtilCadena.SQL(aParam1.Value.ToString(), Not IsNumeric(aParam1.Value), -1) 'Entrecomillamos las cadenas
        End If
      Else
        ' Creamos el literal
        sDeclare &= Clave & " AS ?"
        sAssig &= Clave & ":=" & cUtilCadena.SQL(aParam.ToString(), Not IsNumeric(aParam), -1) 'Entrecomillamos las cadenas
      End If
      Return sDeclare & vbCrLf & sAssig
    Catch ex As Exception
      Return ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Integer-like types, Currency and Single map to NUMBER, while Double, Decimal and the rest fall
  ''' to " ?". A string parameter declares one character more than its current value, e.g. "abc"
  ''' gives VARCHAR2(4), and a Nothing value gives VARCHAR2(1).
  ''' </summary>
  Protected Overridable Function TraceaParametro_GetDeclareType(P As Data.Common.DbParameter) As String
    Try
      If P Is Nothing Then Return " ?"
      Select Case P.DbType
        Case DbType.Int16, DbType.Int32, DbType.Int64, DbType.VarNumeric, DbType.UInt16, DbType.UInt32, DbType.UInt64, DbType.Currency, DbType.Single
          Return " NUMBER;"
        Case DbType.StringFixedLength, DbType.String
          If P.Value IsNot Nothing Then Return " VARCHAR2(" & (P.Value.ToString().Length + 1) & ");"
          Return " VARCHAR2(1);"
        Case Else
          Return " ?"
      End Select
    Catch ex As Exception
      Return String.Empty
    End Try
  End Function

#End Region

#Region " -- Ficheros -- "

  ''' <summary>
  ''' Delegates to pGuardarArchivo; an exception is handled by TrataExcepcion and reported as False.
  ''' </summary>
  Overrides Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
    Try
      Return pGuardarArchivo(TableName, FieldName, WhereCond, buffer)
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  Overrides Function GuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByVal RutaFichero As String) As Boolean
    Try
      Using f As New FileStream(RutaFichero, IO.FileMode.Open, IO.FileAccess.Read)
        ' The file is read whole into memory. The Int32 conversion throws an OverflowException for
        ' files of 2 GB or more, which the catch reports as a failure.
        Dim fileContent(Convert.ToInt32(f.Length) - 1) As Byte
        f.Read(fileContent, 0, Convert.ToInt32(f.Length))
        f.Close()
        Return pGuardarArchivo(TableName, FieldName, WhereCond, fileContent)
      End Using
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' WhereCond is appended as it stands, so it must carry its own WHERE keyword; every matching row
  ''' gets the same bytes. The update's row count is not checked, so a condition that matches no row
  ''' still returns True.
  ''' </summary>
  Protected Overrides Function pGuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
    Try
      Dim sSql As String = " UPDATE " & TableName & " SET " & FieldName & "=:BUFFERIMG " & WhereCond
      Dim command As Data.Common.DbCommand
      command = GetApropiateCommand(sSql, Nothing)
      Dim blobParameter As Data.Common.DbParameter = GetApropiateBufferParameter("BUFFERIMG")
      command.Parameters.Add(blobParameter)
      command.Parameters("BUFFERIMG").Value = buffer
      command.ExecuteNonQuery()
      Return True
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  Overrides Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef Buffer() As Byte, Optional ByVal timeout As Integer = -1) As Boolean
    Try
      ' The builder created below is tied to the adapter, and AddWithKey loads key information
      ' along with the data.
      Dim sSql As String = "SELECT " & FieldName & " FROM " & TableName & " " & WhereCond
      Dim dataAdapter As Data.Common.DbDataAdapter = GetApropiateDataAdapter(sSql)
      Dim dataSet As New DataSet
      Dim builder As Data.Common.DbCommandBuilder = GetApropiateCommandBulider(dataAdapter)

      dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
      ' A timeout of 0 or less keeps the command's default; larger values are capped at
      ' max_timeout.
      If timeout > 0 Then
        If timeout > max_timeout Then timeout = max_timeout
        dataAdapter.SelectCommand.CommandTimeout = timeout
      End If
      dataAdapter.Fill(dataSet, sSql)
      ' With no matching row, Rows(0) throws, and the catch turns that into False; with several
      ' rows only the first is read.
      Dim dataRow As DataRow = dataSet.Tables(0).Rows(0)

      If dataRow(FieldName).GetType().ToString() = "System.DBNull" Then
        Return False
      Else
        Buffer = CType(dataRow(FieldName), Byte())
      End If
      Return True
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Returns the stored length in bytes of the field in the first matching row. The result is 0
  ''' when no row matches or an error occurs.
  ''' </summary>
  Public Overrides Function ComprobarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Long
    Try
      Dim sSql As String = "SELECT LENGTH(" & FieldName & ") FROM " & TableName & " " & WhereCond
      Dim oRs As New cSelect_(Me, sSql)
      If Not oRs.EOF Then
        Return CLng(oRs.CampoNumSiExiste(0, 0))
      End If
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return 0
  End Function

#End Region

#Region " -- SELECTS DE COMPROBACION -- "

  ''' <summary>
  ''' As the Default property, bd("NAME") means ExisteTabla("NAME"). The name is upper-cased and
  ''' trimmed, ALL_TABLES covers every schema the user can see, and any error reads as False.
  ''' </summary>
  Default Overloads Overrides ReadOnly Property ExisteTabla(ByVal Nombre As String) As Boolean
    Get
      Try
        Dim oRs As New cSelect_(Me, "SELECT TABLE_NAME FROM ALL_TABLES WHERE UPPER(TABLE_NAME)='" & cUtilCadena.SQL(Nombre.ToUpper.Trim, False, -1) & "'")
        Return (Not oRs.EOF)
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Same lookup as the table check, but on ALL_OBJECTS limited to OBJECT_TYPE PROCEDURE.
  ''' </summary>
  Overrides ReadOnly Property ExisteElProcedimiento(ByVal Nombre As String) As Boolean
    Get
      Try
        Dim oRs As New cSelect_(Me, "SELECT OBJECT_NAME FROM ALL_OBJECTS WHERE UPPER(OBJECT_NAME)='" & cUtilCadena.SQL(Nombre.ToUpper.Trim, False, -1) & "' AND OBJECT_TYPE ='PROCEDURE'")
        Return (Not oRs.EOF)
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Same lookup limited to OBJECT_TYPE FUNCTION.
  ''' </summary>
  Overrides ReadOnly Property ExisteLaFuncion(ByVal Nombre As String) As Boolean
    Get
      Try
        Dim oRs As New cSelect_(Me, "SELECT OBJECT_NAME FROM ALL_OBJECTS WHERE UPPER(OBJECT_NAME)='" & cUtilCadena.SQL(Nombre.ToUpper.Trim, False, -1) & "' AND OBJECT_TYPE ='FUNCTION'")
        Return (Not oRs.EOF)
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

  ''' <summary>
  ''' An empty Tipo drops the type filter, so an object of any kind with that name counts.
  ''' </summary>
  Private ReadOnly Property pExisteElObjeto(ByVal Nombre As String, Optional ByVal Tipo As String = "") As Boolean
    Get
      Try
        Dim oRs As New cSelect_(Me, "SELECT OBJECT_NAME FROM ALL_OBJECTS WHERE " & _
                              " UPPER(OBJECT_NAME)='" & cUtilCadena.SQL(Nombre.ToUpper.Trim, False, -1) & "' " & _
                              IIf(Tipo = "", "", " AND OBJECT_TYPE='" & cUtilCadena.SQL(Tipo.ToUpper.Trim, False, -1) & "'").ToString)
        Return (Not oRs.EOF)
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Both names are upper-cased and trimmed before matching ALL_TAB_COLUMNS; any error reads as
  ''' False.
  ''' </summary>
  Overrides ReadOnly Property ExisteColumna(ByVal Columna As String, ByVal EnTabla As String) As Boolean
    Get
      Try
        Dim oRs As New cSelect_(Me, "SELECT COLUMN_NAME FROM ALL_TAB_COLUMNS WHERE UPPER(TABLE_NAME)='" & cUtilCadena.SQL(EnTabla.ToUpper.Trim, False, -1) & "' AND UPPER(COLUMN_NAME)='" & cUtilCadena.SQL(Columna.ToUpper.Trim, False, -1) & "'")
        Return (Not oRs.EOF)
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

#End Region

#Region " -- PROPIEDAD Y METODO CFD -- "

  ''' <summary>
  ''' Returns tables and views owned by the session schema or session user, coded TB or VW. The text
  ''' ends on a WHERE condition, so callers append " AND ..." clauses and an ORDER BY.
  ''' </summary>
  Protected Overrides ReadOnly Property CFD_TABLASYVISTAS As String
    Get
      Return "SELECT OBJECT_NAME AS TABLE_NAME, " & _
             "CASE OBJECT_TYPE WHEN 'TABLE' THEN 'TB' WHEN 'VIEW' THEN 'VW' END AS TABLE_TYPE " & _
             " FROM ALL_OBJECTS " & _
             " WHERE (OBJECT_TYPE ='TABLE' OR OBJECT_TYPE='VIEW') AND " & _
             "( OWNER=sys_context('USERENV','SESSION_SCHEMA') " & _
             " OR OWNER=SYS_CONTEXT('USERENV','SESSION_USER'))"
    End Get
  End Property

  ''' <summary>
  ''' The join matches on table name only, so both sides filter OWNER to the session schema or user,
  ''' which keeps other schemas' same-named tables out.
  ''' </summary>
  Protected Overrides ReadOnly Property CFD_COLUMNAS As String
    Get
      Return "SELECT ALL_TAB_COLUMNS.COLUMN_NAME, " & _
              "ALL_TAB_COLUMNS.DATA_TYPE, " & _
              "ALL_TAB_COLUMNS.CHAR_LENGTH, " & _
              "ALL_OBJECTS.OBJECT_NAME AS TABLE_NAME " & _
              "FROM ALL_OBJECTS " & _
              " JOIN ALL_TAB_COLUMNS On ALL_TAB_COLUMNS.TABLE_NAME=ALL_OBJECTS.OBJECT_NAME " & _
              "WHERE (ALL_OBJECTS.OBJECT_TYPE ='TABLE' OR ALL_OBJECTS.OBJECT_TYPE='VIEW') AND ( ALL_OBJECTS.OWNER=sys_context('USERENV','SESSION_SCHEMA') OR ALL_OBJECTS.OWNER=SYS_CONTEXT('USERENV','SESSION_USER')) " & _
              "AND ( ALL_TAB_COLUMNS.OWNER=sys_context('USERENV','SESSION_SCHEMA') OR ALL_TAB_COLUMNS.OWNER=SYS_CONTEXT('USERENV','SESSION_USER'))"
    End Get
  End Property

  Overrides Function ObtenerTablasYVistas() As cSelect_
    Dim sSql As String = CFD_TABLASYVISTAS
    Return New cSelect_(Me, sSql)
  End Function

  Overrides Function ObtenerTablasYVistasXCadena(pattern As String) As cSelect_
    ' The pattern is a substring match; a % or _ inside it still acts as a LIKE wildcard.
    Dim sSql As String = CFD_TABLASYVISTAS & _
                         " AND UPPER(OBJECT_NAME) LIKE '%" & cUtilCadena.SQL(pattern.ToUpper.Trim, False, -1) & "%'" & _
                         " ORDER BY OBJECT_NAME"
    Return New cSelect_(Me, sSql)
  End Function

  Overrides Function ObtenerTablas() As cSelect_
    ' ORDER BY can use TABLE_NAME because the base query aliases OBJECT_NAME to it.
    Dim sSql As String = CFD_TABLASYVISTAS & _
                           "  AND OBJECT_TYPE='TABLE'" & _
                           " ORDER BY TABLE_NAME"
    Return New cSelect_(Me, sSql)
  End Function

  Overrides Function ObtenerVistas() As cSelect_
    Dim sSql As String = CFD_TABLASYVISTAS & _
                         " AND OBJECT_TYPE='VIEW'" & _
                         " ORDER BY TABLE_NAME"
    Return New cSelect_(Me, sSql)
  End Function

  ''' <summary>
  ''' Exact, case-insensitive table name match, sorted by column name.
  ''' </summary>
  Overrides Function ObtenerColumnasDeTabla(ByVal nbtabla As String) As cSelect_
    Dim sSql As String = CFD_COLUMNAS & _
                         " AND UPPER(ALL_OBJECTS.OBJECT_NAME) =" & cUtilCadena.SQL(nbtabla.ToUpper.Trim, True, -1) & _
                         " ORDER BY ALL_TAB_COLUMNS.COLUMN_NAME"
    Return New cSelect_(Me, sSql)
  End Function

  Overrides Function ObtenerColumnasDeTablaXCadena(ByVal nbtabla As String, pattern As String) As cSelect_
    Dim sSql As String = CFD_COLUMNAS & _
                         " AND UPPER(ALL_OBJECTS.OBJECT_NAME) =" & cUtilCadena.SQL(nbtabla.ToUpper.Trim, True, -1) & _
                         " AND UPPER(ALL_TAB_COLUMNS.COLUMN_NAME) like '%" & cUtilCadena.SQL(pattern.ToUpper.Trim, False, -1) & "%'" & _
                         " ORDER BY ALL_TAB_COLUMNS.COLUMN_NAME"
    Return New cSelect_(Me, sSql)
  End Function

#End Region

#Region " -- NOMBRES DE COLUMNAS EN LAS TABLAS -- "

  ''' <summary>
  ''' The Declare_* functions give the column type text that AddColumn and similar DDL take as
  ''' tipodato.
  ''' </summary>
  Public Overrides Function Declare_INT_Column() As String
    Return "NUMERIC(10,0)"
  End Function
  Public Overrides Function Declare_CIBFECHA_Column() As String
    Return "NUMERIC(10,0)"
  End Function
  Public Overrides Function Declare_CIBFECHAHORA_Column() As String
    Return "NUMERIC(12,0)"
  End Function
  Public Overrides Function Declare_CIBFECHAHORASEGUNDOS_Column() As String
    Return "NUMERIC(14,0)"
  End Function
  Public Overrides Function Declare_CIBHORA_Column() As String
    Return "NUMERIC(4,0)"
  End Function
  Public Overrides Function Declare_BOOLEAN_Column() As String
    Return "NUMERIC(1,0)"
  End Function
  ''' <summary>
  ''' Sizes of 0 or less fall back to 30 digits, and a negative scale to 0. Example: (0, -1) gives
  ''' NUMERIC(30,0) and (12, 2) gives NUMERIC(12,2).
  ''' </summary>
  Public Overrides Function Declare_NUMERIC_Column(ByVal Tamano As Integer, ByVal Decimales As Integer) As String
    Return CStr("NUMERIC(" & IIf(Tamano > 0, Tamano.ToString, "30") & "," & IIf(Decimales >= 0, CStr(Decimales), "0") & ")")
  End Function
  Public Overrides Function Declare_VARCHAR_Column(ByVal Tamano As Integer) As String
    Return CStr("VARCHAR2(" & IIf(Tamano > 0, Tamano.ToString, TAMCADENA) & ")")
  End Function
  Public Overrides Function Declare_CHAR_Column(ByVal Tamano As Integer) As String
    Return CStr("CHAR(" & IIf(Tamano > 0, Tamano.ToString, "1") & ")")
  End Function
  Public Overrides Function Declare_TEXT_Column() As String
    Return TEXTOLARGO
  End Function

  Public Overrides Function Declare_BINARY_Column() As String
    Return BINARIO
  End Function

  ''' <summary>
  ''' Returns False without changing anything when the column already exists. Both names are
  ''' upper-cased and double-quoted, so Oracle stores them exactly in upper case. Example: ("cli",
  ''' "nota", "VARCHAR2(20)", True) builds ALTER TABLE "CLI" ADD "NOTA" VARCHAR2(20) NULL. The DDL
  ''' runs through cSelect_.
  ''' </summary>
  Public Overrides Function AddColumn(ByVal tabla As String, ByVal nombre As String, ByVal tipodato As String, ByVal Null As Boolean) As Boolean
    Try
      If ExisteColumna(nombre, tabla) Then Return False
      Dim sql As String = "ALTER TABLE " & """" & tabla.ToUpper.Trim & """" & " ADD """ & nombre.ToUpper.Trim & """" & " " & tipodato & _
                  " " & CStr(IIf(Null, "NULL", "NOT NULL"))
      Dim oRs As New cSelect_(Me, sql)
      oRs.Close()
      Return True
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Returns True when the column is already absent, so deleting twice does no harm.
  ''' </summary>
  Public Overrides Function DeleteColumn(ByVal tabla As String, ByVal nombre As String) As Boolean
    Try
      If Not ExisteColumna(nombre, tabla) Then Return True
      Dim sql As String = "ALTER TABLE " & """" & tabla.ToUpper.Trim & """" & " DROP COLUMN """ & nombre.ToUpper.Trim & """"
      Dim oRs As New cSelect_(Me, sql)
      oRs.Close()
      Return True
    Catch ex As Exception
      TrataExcepcion(ex)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Returns False when the table exists, and any error is swallowed into False. Oracle 11 has no
  ''' identity columns, so there the key is a plain NUMBER with a named constraint plus a sequence.
  ''' Example: "clientes" and "id" give PK_CLIENTES and CLIENTES_ID_SEQ, each cut to 30 characters.
  ''' Other versions use an identity column whose primary key is unnamed, so Oracle names that
  ''' constraint itself.
  ''' </summary>
  Public Overrides Function CreateTableConPrimaryKey(ByVal tabla As String, ByVal IdColumnName As String) As Boolean
    Try
      tabla = tabla.ToUpper.Trim
      IdColumnName = IdColumnName.ToUpper.Trim
      If Me.ExisteTabla(tabla) Then Return False

      Dim PkName As String = "PK_" & tabla.Replace(" ", "_")
      If PkName.Length > 30 Then PkName = PkName.Substring(0, 30)
      Dim StrSql As String = "CONSTRAINT " & PkName & " PRIMARY KEY (" & IdColumnName & ")"
      If Me.version = "11" Then
        Dim sql As String = "CREATE TABLE """ & tabla & """ (" & IdColumnName & " NUMBER , " & StrSql & ")"
        Dim oRs As New cSelect_(Me, sql)
        oRs.Close()

        'Creamos la secuencia
        Dim sequence As String = tabla & "_" & IdColumnName & "_SEQ"
        If sequence.Length > 30 Then sequence = sequence.Substring(0, 30)
        sql = "CREATE SEQUENCE """ & sequence & """ " & _
                       " MINVALUE 1" & _
                       " MAXVALUE 999999999999999999999999" & _
                       " INCREMENT BY 1" & _
                       " START WITH 1" & _
                       " NOCACHE" & _
                       " NOCYCLE"
        oRs = New cSelect_(Me, sql)
        oRs.Close()

        Return True
      End If
      Dim sToCreate As String = "CREATE TABLE """ & tabla & """(" & IdColumnName & " NUMBER GENERATED by default on null as IDENTITY, PRIMARY KEY (" & IdColumnName & ") )"
      Dim oRs2 As New cSelect_(Me, sToCreate)
      oRs2.Close()
      Return True
    Catch ex As Exception
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Normalises the name (upper case, spaces to underscores, at most 30 characters) and returns it
  ''' when it is free. Otherwise numeric suffixes are tried, e.g. an existing PEDIDO leads to
  ''' PEDIDO0 through PEDIDO9, then PEDIDO00 upward. If every candidate is taken, the normalised
  ''' name itself is returned.
  ''' </summary>
  Public Overrides Function CheckTableName(ByVal aNombre As String) As String
    aNombre = aNombre.ToUpper().Trim().Replace(" ", "_")
    If aNombre.Length > 30 Then
      aNombre = aNombre.Substring(0, 30)
    End If

    If Not Me.ExisteTabla(aNombre) Then Return aNombre
    CheckTableName = CStr(CheckTableName_rec(aNombre, 1))
    If cUtilCadena.IsNotNull(CheckTableName) Then Return CheckTableName

    Return aNombre
  End Function
  ''' <summary>
  ''' The base is shortened so the name plus indice digits stays within 30, e.g. a 30-character base
  ''' at indice 1 keeps 29 characters and one digit. Each candidate costs one ExisteTabla query, up
  ''' to 10+100+1000+10000+100000 = 111110 before indice 6 returns the empty result.
  ''' </summary>
  Private Function CheckTableName_rec(ByVal aNombre As String, ByVal indice As Long) As Object
    If indice > 5 Then Return String.Empty
    If aNombre.Length > 30 - indice Then aNombre = aNombre.Substring(0, CInt(30 - indice))
    Dim nombre As String = String.Empty
    For l As Long = 0 To CLng((10 ^ (indice)) - 1)
      nombre = aNombre & l.ToString("D" & indice)
      If Not Me.ExisteTabla(nombre) Then Return nombre
    Next
    Return CheckTableName_rec(aNombre, indice + 1)
  End Function
  ''' <summary>
  ''' Adds Oracle rules to the base check: no leading underscore, and at most 30 characters after
  ''' trimming.
  ''' </summary>
  Public Overrides Function IsValidName(ByVal name As String) As Boolean
    If Not MyBase.IsValidName(name) Then Return False
    If name.Trim.StartsWith("_") Then Return False
    If name.Trim.Length > 30 Then Return False 'Maximo
    Return True
  End Function

  ''' <summary>
  ''' Matches the 30-character cut applied by CheckTableName and CreateTableConPrimaryKey.
  ''' </summary>
  Public Overrides ReadOnly Property TamanioMaximoNombre As Integer
    Get
      Return 30
    End Get
  End Property

#End Region

End Class
