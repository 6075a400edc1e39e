' Implements the cBaseDatos operations over an ODBC data source. It opens OdbcConnection objects
' from the stored connection string and builds ODBC commands, adapters, parameters and command
' builders for the base class. Binary fields are read, written and sized with plain SQL. Abrir is
' what sets mdbconnection, and every command and adapter built here is bound to that connection,
' so Abrir must succeed before any query runs. Transactions are sent as SQL statements through
' EjecutarComando, and most errors go to TrataExcepcion and become False or 0 results.
Imports System.Data.Odbc

#Region " cBaseDatosODBC  "
<System.Serializable()> _
Public Class cBaseDatosODBC
    Inherits cBaseDatos

    Sub New(ByVal acadenaconexion As cConexionString)
        MyBase.New(acadenaconexion)
    End Sub

    ''' <summary>
    ''' Reuses the caller's connection when one is given and creates one otherwise. A closed
    ''' connection gets the stored connection string again before opening, while an open one is kept
    ''' as is. Because Conexion is ByRef, the caller receives any connection created here, and the
    ''' result is read from Conectado after mdbconnection is set.
    ''' </summary>
    Public Overrides Function Abrir(ByRef Conexion As System.Data.Common.DbConnection) As Boolean
        Try
            m_exception = Nothing

            If Conexion Is Nothing Then
                Conexion = New OdbcConnection(MyBase.m_cadenaconexion.ToString)
            End If
            If Conexion.State = ConnectionState.Closed Then
                Conexion.ConnectionString = MyBase.m_cadenaconexion.ToString
                Conexion.Open()
            End If
            MyBase.mdbconnection = Conexion
            Return Me.Conectado
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Gives log writing its own instance with the same connection string, so log statements do not
    ''' run on this instance's connection. An instance already flagged as the log database returns
    ''' itself, and a failure while building the new instance falls back to this one.
    ''' </summary>
    Protected Overrides ReadOnly Property AbrirBaseDeDatosParaLogs() As cBaseDatos
        Get
            If MyBase.m_soybdlog Then
                Return Me
            End If
            Try
                Dim bd As New cBaseDatosODBC(Me.ConnectionString)
                bd.m_soybdlog = True
                bd.Abrir()
                Return bd
            Catch ex As Exception

                Return Me
            End Try

        End Get
    End Property
    Public Overrides Function Abrir() As Boolean
        Try
            m_exception = Nothing
            ' Hands a fresh, unopened OdbcConnection to the overload above, which sets its
            ' connection string and opens it.
            Return Abrir(New OdbcConnection)
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function


    Public Overrides Sub ClearPool()
        'No se puede!!!
    End Sub

    Public Overrides Sub AddParameter(ByVal cmd As System.Data.Common.DbCommand, ByVal nombre As String, ByVal value As Object)
        ' A Nothing value is stored as DBNull.Value so that SQL NULL is sent. ODBC binds
        ' parameters by position, so the order of AddParameter calls must match the order of the
        ' "?" markers in the command text.
        CType(cmd, OdbcCommand).Parameters.AddWithValue("@" & nombre, IIf(value Is Nothing, DBNull.Value, value))
    End Sub
    Public Overrides Sub DataAdapter_CommandTimeOut(ByVal da As System.Data.Common.DataAdapter, ByVal timeout As Integer)
        ' Only the select command's timeout changes, so the adapter must be an OdbcDataAdapter
        ' that already has a SelectCommand.
        CType(da, OdbcDataAdapter).SelectCommand.CommandTimeout = timeout
    End Sub
    Public Overrides Sub DataAdapter_FillDataTable(ByVal da As System.Data.Common.DataAdapter, ByVal dt As System.Data.DataTable)
        CType(da, OdbcDataAdapter).Fill(dt)
    End Sub

    Protected Overrides Function GetApropiateDataAdapter(Optional ByVal TxtSql As String = "") As System.Data.Common.DbDataAdapter
        ' Without SQL text, the adapter is returned with no select command, for callers that
        ' attach one later.
        If cUtilCadena.IsNull(TxtSql) Then
            Return New OdbcDataAdapter
        Else
            Return New OdbcDataAdapter(TxtSql, MyBase.mdbconnection)
        End If
    End Function

    Protected Overrides Function GetApropiateDataAdapter(ByVal aDBComand As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        ' A missing command falls back to an empty adapter instead of throwing.
        If aDBComand Is Nothing Then Return GetApropiateDataAdapter("")
        Return New OdbcDataAdapter(aDBComand)
    End Function
    Public Overrides Function GetApropiateCommand(ByVal TxtSql As String, Optional ByVal Transaction As System.Data.Common.DbTransaction = Nothing) As System.Data.Common.DbCommand
        If Transaction Is Nothing Then
            Return New OdbcCommand(TxtSql, MyBase.mdbconnection)
        Else
            Return New OdbcCommand(TxtSql, MyBase.mdbconnection, Transaction)
        End If
    End Function
    Protected Overrides Function GetApropiateBufferParameter(ByVal NombreParametro As String) As System.Data.Common.DbParameter
        ' Binary payloads are bound as OdbcType.Image, which is how pGuardarArchivo sends the
        ' whole buffer.
        Return New OdbcParameter(NombreParametro, OdbcType.Image)
    End Function
    Protected Overrides Function GetApropiateCommandBulider(ByRef DataAdapter As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
        Return New OdbcCommandBuilder(CType(DataAdapter, OdbcDataAdapter))
    End Function


    Public Overrides Function GetApropiateConexion() As System.Data.Common.DbConnection
        Return New OdbcConnection
    End Function
    Protected Overrides Function GetApropiateTransaction() As System.Data.Common.DbTransaction
        ' Returns Nothing because transactions here are driven by SQL text in BeginTransaction and
        ' its companions.
        Return Nothing
    End Function


    Protected Overrides Function pGuardarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef buffer() As Byte) As Boolean
        Try
            ' WhereCond is appended verbatim and must include its own WHERE keyword; when
            ' empty, every row is updated.
            ' ODBC marks its parameters with "?" and binds them in order.
            Dim sSql As String = "UPDATE " & TableName & " SET " & FieldName & "=? " & WhereCond
            Dim cmd As System.Data.Common.DbCommand = GetApropiateCommand(sSql)
            Dim p As System.Data.Common.DbParameter = GetApropiateBufferParameter("@BUFFERIMG")
            cmd.Parameters.Add(p)
            ' The value is set by looking the parameter up by name; being the only parameter, it
            ' fills the single "?" in the UPDATE.
            cmd.Parameters("@BUFFERIMG").Value = buffer
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function
    Public Overrides Function LeerArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, ByRef Buffer() As Byte, Optional ByVal timeout As Integer = -1) As Boolean
        Try
            Dim sSql As String = "SELECT " & FieldName & " FROM " & TableName & " " & WhereCond
            Dim aAdapter As System.Data.Common.DbDataAdapter = GetApropiateDataAdapter(sSql)
            Dim aDs As New System.Data.DataSet
            Dim aCB As System.Data.Common.DbCommandBuilder = GetApropiateCommandBulider(aAdapter)
            aAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ' A timeout of zero or less keeps the adapter's default, and larger values are capped
            ' at max_timeout.
            If timeout > 0 Then
                If timeout > max_timeout Then timeout = max_timeout
                aAdapter.SelectCommand.CommandTimeout = timeout
            End If
            aAdapter.Fill(aDs, sSql)
            ' Only the first returned row is read. With no rows, Rows(0) throws, and the Catch
            ' returns False after TrataExcepcion.
            Dim aRow As System.Data.DataRow = aDs.Tables(0).Rows(0)
            ' A NULL field returns False without calling TrataExcepcion, so no exception is
            ' recorded for that case.
            If aRow.Item(FieldName).GetType.ToString = "System.DBNull" Then
                Return False
            End If
            Buffer = CType(aRow.Item(FieldName), Byte())
            ' When the old file handling flag is set, the last stored byte is dropped; for
            ' example, a 10-byte field comes back as 9 bytes.
            If TratamientoDeFicherosAntiguo Then Array.Resize(Buffer, Buffer.Length - 1)
            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function
    Public Overrides Function ComprobarArchivo(ByVal TableName As String, ByVal FieldName As String, ByVal WhereCond As String, Optional ByVal timeout As Integer = -1) As Long
        Try
            ' DATALENGTH gives the stored byte count of the field, and the value in the first row
            ' and column is returned. The result is 0 when no row matches or the query fails.
            Dim sSql As String = "SELECT DATALENGTH(" & FieldName & ") FROM " & TableName & " " & WhereCond
            Dim tabla As cSelect_
            tabla = New cSelect_(Me, sSql)
            If tabla.EOF = False Then
                Return CLng(tabla.CampoNumSiExiste(0, 0))
            Else
                Return 0
            End If
        Catch ex As Exception
            TrataExcepcion(ex)
            Return 0
        End Try
    End Function


    Default Public Overrides ReadOnly Property ExisteTabla(ByVal Nombre As String) As Boolean
        Get

            Try
                Return pExisteElObjeto(Nombre, "U")
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ExisteElProcedimiento(ByVal Nombre As String) As Boolean
        Get

            Try
                Return pExisteElObjeto(Nombre, "P")
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Private ReadOnly Property pExisteElObjeto(ByVal Nombre As String, Optional ByVal Tipo As String = "") As Boolean
        Get
            Try
                ' Checks existence by running a query that can return no rows. If the name can be
                ' selected from, True is returned, and any error gives False; the name is
                ' upper-cased and trimmed before it goes into the SQL.
                Dim tbl As New cSelect_(Me, "SELECT * FROM " & Nombre.ToUpper.Trim & " WHERE 1=0;")
                tbl.Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ExisteColumna(ByVal Columna As String, ByVal EnTabla As String) As Boolean
        Get
            Try
                ' Selecting the column under an always-false filter checks that both the table and
                ' the column resolve, without fetching any data.
                Dim tbl As New cSelect_(Me, "SELECT " & Columna & " FROM " & EnTabla & " WHERE 1=0")
                tbl.Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
#Region "Transacciones"
    Public Overrides Sub BeginTransaction()
        ' The transaction is plain SQL on the open connection, so it depends on the data source
        ' accepting this statement syntax.
        EjecutarComando("BEGIN TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
    End Sub

    Public Overrides Sub CommitTransaction()

        ' A failed commit is reported to the caller.
        Try
            EjecutarComando("COMMIT TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception
            TrataExcepcion(ex)
        End Try
    End Sub

    Public Overrides Sub rollbacktransaction()

        Try
            ' Errors during rollback are discarded, so a failed rollback leaves nothing for the
            ' caller to inspect.
            EjecutarComando("ROLLBACK TRANSACTION", -1, False, CDebugItem.eTipoCodigo.System, String.Empty)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function type() As String
        ' Fixed identifier for this back end.
        Return "odbc"
    End Function
#End Region


    Public Overrides Function version() As String
        ' No version is reported for ODBC sources; callers receive an empty string.
        Return String.Empty
    End Function
End Class
#End Region
