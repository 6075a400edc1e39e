''' <summary>
''' The catalogue, column declarations and server information on PostgreSQL.
''' </summary>
Public Class CatalogoTests

    <Fact>
    Public Sub TablesViewsAndColumnsAreListed()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT, nombre VARCHAR(10)",
            Sub(Tabla)
                ' A view over the table lets the listings tell tables from views. The Finally
                ' drops it so no view is left depending on the table.
                BD.EjecutarComando("CREATE VIEW v" & Tabla & " AS SELECT id FROM " & Tabla)
                Try
                    Assert.Contains(Tabla, Db.Columna(BD.ObtenerTablasYVistas))
                    ' The filter ignores case, since the upper-case text finds both objects, and
                    ' they come back table first, then view.
                    Assert.Equal({Tabla, "v" & Tabla}, Db.Columna(BD.ObtenerTablasYVistasXCadena(Tabla.ToUpper)))
                    Assert.Contains(Tabla, Db.Columna(BD.ObtenerTablas))
                    Assert.DoesNotContain("v" & Tabla, Db.Columna(BD.ObtenerTablas))
                    Assert.Contains("v" & Tabla, Db.Columna(BD.ObtenerVistas))
                    Assert.Equal({"id", "nombre"}, Db.Columna(BD.ObtenerColumnasDeTabla(Tabla)))
                    ' The column filter matches a substring without case, so "OMB" finds "nombre".
                    Assert.Equal({"nombre"}, Db.Columna(BD.ObtenerColumnasDeTablaXCadena(Tabla, "OMB")))
                    Assert.True(BD.ExisteTabla(Tabla))
                    ' The default property answers whether a table exists, ignoring case.
                    Assert.True(BD(Tabla.ToUpper))
                    Assert.False(BD.ExisteTabla("no_existe"))
                    Assert.True(BD.ExisteColumna("NOMBRE", Tabla))
                    Assert.False(BD.ExisteColumna("otra", Tabla))
                    ' A built-in function such as now counts as an existing procedure.
                    Assert.True(BD.ExisteElProcedimiento("now"))
                    ' Names come back upper-cased in no fixed order, so they are sorted before
                    ' comparing.
                    Assert.Equal({"ID", "NOMBRE"}, Db.Columna(BD.SPECIAL_ListaColumnasParaSQL_cPRoceso(Tabla)).OrderBy(Function(N) N))
                Finally
                    BD.EjecutarComando("DROP VIEW v" & Tabla)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub ColumnsAreAddedWithTheDeclaredTypesAndDropped()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT",
            Sub(Tabla)
                ' Each Declare_ method gives the server's type text for one column kind. A CHAR
                ' width of 0 is still accepted when the column is added.
                Dim Columnas As New Dictionary(Of String, String) From {
                    {"c_varchar", BD.Declare_VARCHAR_Column(5)}, {"c_char", BD.Declare_CHAR_Column(0)},
                    {"c_fecha", BD.Declare_CIBFECHA_Column}, {"c_fh", BD.Declare_CIBFECHAHORA_Column},
                    {"c_fhs", BD.Declare_CIBFECHAHORASEGUNDOS_Column}, {"c_hora", BD.Declare_CIBHORA_Column},
                    {"c_num", BD.Declare_NUMERIC_Column(8, 2)}, {"c_bool", BD.Declare_BOOLEAN_Column},
                    {"c_text", BD.Declare_TEXT_Column}, {"c_bin", BD.Declare_BINARY_Column}}
                For Each C In Columnas
                    Assert.True(BD.AddColumn(Tabla, C.Key, C.Value, True), C.Value)
                Next
                ' Adding a column that already exists returns False.
                Assert.False(BD.AddColumn(Tabla, "c_char", "INT", True))
                ' Date-time values are packed numbers: 202401151030 with minutes, 20240115103045
                ' with seconds, and 1030 for a time. The seconds form is read back as a Decimal
                ' with the same digits.
                BD.EjecutarComando("INSERT INTO " & Tabla & " (c_varchar, c_fh, c_fhs, c_hora, c_bin) VALUES (@v, @fh, @fhs, @h, @b)", -1, False, CDebugItem.eTipoCodigo._Sin_Definir, "",
                                   Db.Parametros("v", "abcde", "fh", 202401151030L, "fhs", 20240115103045L, "h", 1030, "b", New Byte() {1}))
                Assert.Equal(20240115103045D, New cSelect_(BD, "SELECT c_fhs FROM " & Tabla).Campo(0))
                Assert.True(BD.DeleteColumn(Tabla, "c_varchar"))
                ' Dropping a column that is already gone still returns True, so DeleteColumn can
                ' be repeated.
                Assert.True(BD.DeleteColumn(Tabla, "c_varchar"))
                Assert.False(BD.ExisteColumna("c_varchar", Tabla))
            End Sub)
    End Sub

    <Fact>
    Public Sub NamesAreCheckedAgainstTheRulesOfEachDatabase()
        Dim Pg As cbasedatos = Db.AbrirPg()
        Assert.True(Pg.IsValidName("mi_tabla"))
        Assert.False(Pg.IsValidName("1tabla"))
        Assert.False(Pg.IsValidName("mi tabla"))
        ' A 64-character name is too long, because PostgreSQL identifiers are limited to 63 bytes.
        Assert.False(Pg.IsValidTableName(New String("a"c, 64)))
        ' On PostgreSQL, CheckTableName keeps the space; the SQL Server class below turns it into
        ' an underscore.
        Assert.Equal("mi tabla", Pg.CheckTableName("mi tabla"))
        Dim Ora As New cBDOracle(New cConexionString("x"))
        ' Oracle's rules reject a leading underscore that PostgreSQL accepts.
        Assert.False(Ora.IsValidName("_tabla"))
        Assert.True(Pg.IsValidName("_tabla"))
        Assert.Equal("Mis_Datos", New cBDSqlServer(New cConexionString("x")).CheckTableName("Mis Datos"))
        Pg.Cerrar()
    End Sub

    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    Public Sub ServerInformation(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        Assert.Equal("comunes", BD.BDName)
        Assert.True(Guid.TryParse(BD.NewGUID, Nothing))
        Assert.Equal(Date.Now.Year, BD.Now.Year)
        ' The session's time zone name must equal the local one that cTimeZoneInfo reports.
        Assert.Equal(cTimeZoneInfo.LocalTimeZoneId, BD.TimeZoneName)
        If Conexion = enumtipoconexion.PostgreSQL Then
            Assert.Matches("^\d+\.\d+", BD.version)
            Assert.StartsWith("PostgreSQL ", BD.versionFull)
            ' version holds only the number, while versionFull holds the whole banner starting
            ' with the product name.
            Assert.DoesNotContain("PostgreSQL", BD.version)
            Assert.Equal("public", BD.SchemaName)
        End If
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub SqlServerAndOracleCatalogueQueriesAsTraced()
        ' Neither server is here: each query is read from the trace of its failed run.
        Dim Trazas As New cDebugBd(10)
        ' These connection strings reach no server, so each call fails, and the SQL it tried is
        ' left in the shared cDebugBd trace.
        Dim Sql As New cBDSqlServer(New cConexionString("Server=x")) With {.debug = Trazas}
        Dim Ora As New cBDOracle(New cConexionString("x", eEstilocadenadeconexion.dotnet, enumtipoconexion.oracle, enumtipoBaseDeDatos.oracle)) With {.debug = Trazas}
        ' Record.Exception swallows the failure, and the extracted trace item's SQl gives the
        ' query that was attempted.
        Dim Traza = Function(Llamada As Action) As String
                        Record.Exception(Llamada)
                        Return Trazas.Extract.SQl
                    End Function
        Assert.Contains("WHERE TABLE_TYPE='BASE TABLE'", Traza(Sub() Sql.ObtenerTablas()))
        Assert.Contains("WHERE TABLE_TYPE='VIEW'", Traza(Sub() Sql.ObtenerVistas()))
        Assert.Equal("SELECT SCHEMA_NAME()", Traza(Sub() Sql.SchemaName()))
        ' Oracle compares upper-cased table names, so "clientes" appears as 'CLIENTES' in the
        ' query.
        Assert.Contains("UPPER(TABLE_NAME)='CLIENTES'", Traza(Sub() Ora.SPECIAL_ListaColumnasParaSQL_cPRoceso("clientes")))
    End Sub

End Class
