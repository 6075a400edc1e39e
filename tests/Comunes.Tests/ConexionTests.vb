''' <summary>
''' Connection strings, the provider they choose, and opening, closing and failing to open.
''' </summary>
Public Class ConexionTests

    <Fact>
    Public Sub ConnectionStringReadsItsParameters()
        Dim C As New cConexionString("Server=srv;Database=Ventas;Uid=ana;Pwd=x=y")
        ' Parameter names match without case and ignoring surrounding spaces. The value is
        ' everything after the first "=", so "Pwd=x=y" gives "x=y", and a missing key gives "".
        Assert.Equal("Ventas", C.GetParametro("DATABASE"))
        Assert.Equal("x=y", C.GetParametro("pwd"))
        Assert.Equal("", C.GetParametro("port"))
        Assert.Equal("ana", cConexionString.GetParametro(C.ToString, " Uid "))
        Assert.Equal(enumtipoconexion.sqlserver, C.TipoConnexion)

        ' The conversion renames Server, Database, Uid and Pwd to their .NET forms and inserts
        ' Persist Security Info before the user.
        Dim Net As String = cConexionString.ConvertirCadenaSQLServer_VB6_to_PuntoNet(C.ToString)
        Assert.StartsWith("Data Source=srv;Initial Catalog=Ventas;Persist Security Info=True;User ID=ana;Password=x=y;", Net)
        Assert.EndsWith("Application Name=.Net SQL Client [PLAN.W];", Net)
    End Sub

    ''' <summary>
    ''' The connection type, trimmed and without case, picks the class, and an unknown type falls
    ''' back to the SQL Server class. The database type only sets TipoBD.
    ''' </summary>
    <Theory>
    <InlineData("postgresql", "postgresql", GetType(cBDPgSQL))>
    <InlineData(" ORACLE ", "oracle", GetType(cBDOracle))>
    <InlineData("odbc", "db2", GetType(cBaseDatosODBC))>
    <InlineData("sqlserver", "access", GetType(cBDSqlServer))>
    <InlineData("otra", "otra", GetType(cBDSqlServer))>
    Public Sub TheConnectionTypeChoosesTheProvider(ByVal Conexion As String, ByVal TipoBD As String, ByVal Clase As Type)
        Dim C As New cConexionString("Server=s", ".net", Conexion, TipoBD)
        Assert.IsType(Clase, cbasedatos.GetApropiateBDObject(C))
        Assert.Equal(cConexionString.StrConfig2eTipoDeBD(TipoBD), C.TipoBD)
    End Sub

    <Fact>
    Public Sub OpenCloseAndReopen()
        Dim BD As cbasedatos = Db.AbrirPg()
        Assert.True(BD.Conectado)
        Assert.Equal("comunes", BD.DataBaseName)
        BD.Cerrar()
        Assert.Equal(ConnectionState.Closed, BD.Estado)
        ' After Cerrar, ReAbrir opens again with the stored string.
        Assert.True(BD.ReAbrir())
        Assert.Equal(1, CInt(New cSelect_(BD, "SELECT 1").Campo(0)))
        BD.Cerrar()
        ' Assigning the string makes the connection type be read from it again.
        BD.StrConnectionString = Db.CadenaPg()
        Assert.Equal(enumtipoconexion.PostgreSQL, BD.TipoConexion)
        Assert.IsType(Of cQueryGeneratorPgSql)(BD.NewQueryGenerator)
    End Sub

    <Fact>
    Public Sub ABadPasswordIsKeptAsTheLastError()
        Dim B As New Npgsql.NpgsqlConnectionStringBuilder(Db.CadenaPg()) With {.Password = "mala"}
        Dim BD As cbasedatos = cbasedatos.GetApropiateBDObject(New cConexionString(B.ConnectionString, eEstilocadenadeconexion.dotnet, enumtipoconexion.PostgreSQL, enumtipoBaseDeDatos.PostgreSQL))
        ' With exceptions off, a failed open returns False and keeps both the server's message and
        ' the exception. With them on, the same call throws.
        BD.lanzarexcepciones = False
        Assert.False(BD.Abrir())
        Assert.True(BD.HayError)
        Assert.Contains("password", BD.ultimoerror)
        Assert.IsType(Of Npgsql.PostgresException)(BD.exception)

        BD.lanzarexcepciones = True
        Assert.ThrowsAny(Of Exception)(Function() BD.Abrir())
    End Sub

End Class
