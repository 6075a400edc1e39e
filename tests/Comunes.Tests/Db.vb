''' <summary>
''' Opens the test database named by the COMUNES_PG setting (an Npgsql connection string), as a
''' caller does: through cbasedatos.GetApropiateBDObject.
''' </summary>
Public Module Db

    Public Function CadenaPg() As String
        Dim Cadena As String = Environment.GetEnvironmentVariable("COMUNES_PG")
        If String.IsNullOrEmpty(Cadena) Then Throw New InvalidOperationException("COMUNES_PG is not set; .ci/run sets it.")
        Return Cadena
    End Function

    Public Function Abrir(ByVal Conexion As enumtipoconexion, ByVal TipoBD As enumtipoBaseDeDatos, Optional ByVal Cadena As String = Nothing) As cbasedatos
        Dim BD As cbasedatos = cbasedatos.GetApropiateBDObject(New cConexionString(If(Cadena, CadenaPg()), eEstilocadenadeconexion.dotnet, Conexion, TipoBD))
        Assert.True(BD.Abrir())
        Return BD
    End Function

    ''' <summary>
    ''' The same server through unixODBC's "PostgreSQL Unicode" driver.
    ''' </summary>
    Public Function CadenaOdbc() As String
        Dim B As New Npgsql.NpgsqlConnectionStringBuilder(CadenaPg())
        Return String.Format("Driver={{PostgreSQL Unicode}};Server={0};Port={1};Database={2};Uid={3};Pwd={4}", B.Host, B.Port, B.Database, B.Username, B.Password)
    End Function

    ''' <summary>
    ''' PostgreSQL itself, or through ODBC, or through the Oracle class on its stand-in.
    ''' </summary>
    Public Function AbrirCon(ByVal Conexion As enumtipoconexion) As cbasedatos
        Select Case Conexion
            Case enumtipoconexion.odbc : Return Abrir(enumtipoconexion.odbc, enumtipoBaseDeDatos.PostgreSQL, CadenaOdbc())
            Case enumtipoconexion.oracle : Return AbrirOracle()
            Case Else : Return AbrirPg()
        End Select
    End Function

    Public Function AbrirPg() As cbasedatos
        Return Abrir(enumtipoconexion.PostgreSQL, enumtipoBaseDeDatos.PostgreSQL)
    End Function

    Public Function AbrirOracle() As cbasedatos
        Return Abrir(enumtipoconexion.oracle, enumtipoBaseDeDatos.oracle)
    End Function

    ''' <summary>
    ''' Name, value, name, value... as the parameter dictionary the cbasedatos methods take.
    ''' </summary>
    Public Function Parametros(ByVal ParamArray Pares() As Object) As Dictionary(Of String, Object)
        Dim D As New Dictionary(Of String, Object)
        For I As Integer = 0 To Pares.Length - 1 Step 2
            D.Add(CStr(Pares(I)), Pares(I + 1))
        Next
        Return D
    End Function

    ''' <summary>
    ''' One INSERT per row through the database's own query generator, values as parameters.
    ''' </summary>
    Public Sub Insertar(ByVal BD As cbasedatos, ByVal Tabla As String, ByVal Columnas As String, ByVal ParamArray Filas()() As Object)
        Dim Nombres() As String = Columnas.Split(","c)
        For Each Fila As Object() In Filas
            Dim Q As cQueryGen = BD.NewQueryGenerator
            Q.TipoOperacion = cQueryGen.eTipoOperacion.ToInsert_
            Q.Table = Tabla
            For I As Integer = 0 To Nombres.Length - 1
                Q.AddValue(String.Empty, Fila(I), cQueryGen.eTipoDato.Genrico, Nombres(I).Trim)
            Next
            Q.Build_And_Execute()
        Next
    End Sub

    ''' <summary>
    ''' One column of every row from the cursor's position on, as text.
    ''' </summary>
    Public Function Columna(ByVal Sel As cSelect_, Optional ByVal Col As Object = 0) As List(Of String)
        Dim L As New List(Of String)
        Do While Not Sel.EOF
            L.Add(Sel.Campo(Col).ToString)
            Sel.MoveNext()
        Loop
        Return L
    End Function

    ''' <summary>
    ''' Runs Prueba on a new table of the given columns under a unique name; the table is dropped
    ''' and the connection closed afterwards.
    ''' </summary>
    Public Sub ConTabla(ByVal BD As cbasedatos, ByVal Columnas As String, ByVal Prueba As Action(Of String))
        Dim Tabla As String = "t_" & Guid.NewGuid.ToString("N").Substring(0, 12)
        BD.EjecutarComando("CREATE TABLE " & Tabla & " (" & Columnas & ")")
        Try
            Prueba(Tabla)
        Finally
            BD.lanzarexcepciones = False
            BD.EjecutarComando("DROP TABLE " & Tabla)
            BD.Cerrar()
        End Try
    End Sub

End Module
