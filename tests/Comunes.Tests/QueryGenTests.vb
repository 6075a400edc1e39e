Imports Q = _Comunes.cQueryGen

''' <summary>
''' The SQL each database's generator writes, run on PostgreSQL (directly, through ODBC and through
''' the Oracle class on its stand-in), and checked as text for SQL Server and Oracle where it cannot
''' run here.
''' </summary>
Public Class QueryGenTests

    ''' <summary>
    ''' Columns shared by every test that uses ConDatos.
    ''' </summary>
    Private Const Filas As String = "id INT, nombre VARCHAR(20), alta DATE, importe NUMERIC(10,2)"

    ''' <summary>
    ''' Creates a table, inserts three rows, runs the test, and drops the table. Rows 1 and 3 differ
    ''' only in the case of nombre, and row 2 has a NULL importe.
    ''' </summary>
    Private Shared Sub ConDatos(ByVal BD As cbasedatos, ByVal Prueba As Action(Of String))
        Db.ConTabla(BD, Filas,
            Sub(Tabla)
                Db.Insertar(BD, Tabla, "id, nombre, alta, importe",
                            New Object() {1, "Ana", New Date(2024, 2, 28), 10D},
                            New Object() {2, "Luis", New Date(2024, 3, 1), Nothing},
                            New Object() {3, "ana", New Date(2023, 12, 31), 5.5D})
                Prueba(Tabla)
            End Sub)
    End Sub

    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    <InlineData(enumtipoconexion.oracle)>
    Public Sub SelectAllRowsHonoursTopAndOrderBy(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        ' A top of 2 with "id DESC" keeps ids 3 and 2 out of 1, 2 and 3.
        ConDatos(BD, Sub(Tabla) Assert.Equal({"3", "2"}, Db.Columna(BD.Select_AllRows(Tabla, 2, "id DESC", -1, CDebugItem.eTipoCodigo._Sin_Definir, ""), "id")))
    End Sub

    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    <InlineData(enumtipoconexion.oracle)>
    Public Sub SelectByIdBindsTheParameterOfTheDialect(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        ConDatos(BD,
            Sub(Tabla)
                ' A case-sensitive database is searched through LOWER; ODBC's class reports itself
                ' case-insensitive and compares as given.
                Dim PorNombre As cSelect_ = BD.Select_ListOfColumnXId(Tabla, -1, "id", "nombre", If(BD.CaseSensitive, "ANA", "Ana"), Q.eTipoDato.ValStr, "id", -1, CDebugItem.eTipoCodigo._Sin_Definir, "")
                Assert.Equal(If(BD.CaseSensitive, {"1", "3"}, {"1"}), Db.Columna(PorNombre, "id"))
                ' The id is given as text "2" and typed as ValInt, so it matches only Luis.
                Dim PorId As cSelect_ = BD.Select_AllColumnsXId(Tabla, -1, "id", "2", Q.eTipoDato.ValInt, -1, CDebugItem.eTipoCodigo._Sin_Definir, "")
                Assert.Equal({"Luis"}, Db.Columna(PorId, "nombre"))
            End Sub)
    End Sub

    <Fact>
    Public Sub NamesWithSpacesAreQuoted()
        Dim BD As cbasedatos = Db.AbrirPg()
        ' The column name holds a space. cExpCol gets it unquoted, and the generator must quote it
        ' for the SELECT to run.
        Db.ConTabla(BD, """nombre largo"" VARCHAR(10)",
            Sub(Tabla)
                Db.Insertar(BD, Tabla, """nombre largo""", New Object() {"x"})
                Dim G As Q = BD.NewQueryGenerator
                G.Table = Tabla
                G.AddColumna(New Q.cExpCol("nombre largo"))
                Assert.Equal({"x"}, Db.Columna(G.Build_And_Execute_Select, 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub FunctionsRenderInPostgreSql()
        Dim BD As cbasedatos = Db.AbrirPg()
        ConDatos(BD,
            Sub(Tabla)
                Dim G As Q = BD.NewQueryGenerator
                G.Table = Tabla
                ' Row 3 ("ana", 2023-12-31, 5.5) gives "ANA", 5.5 from ISNULL, and "ana-3" from
                ' joining the column, the literal '-' and id.
                G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FUPPER, New Q.cExpCol("nombre"), "mayus"))
                G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FISNULL, New Object() {"importe", 0}, "imp"))
                G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.OpCONCAT, New Object() {"nombre", "'-'", "id"}, "etiqueta"))
                ' A day added to 31 December 2023 gives 1 January 2024, so YEAR is 2024.
                G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FYEAR, New Q.cExpFuncion(Q.cExpFuncion.FADD_DAY, New Object() {"alta", 1}), "anio"))
                ' The parameter n = 3 selects only row 3.
                G.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Q.eTipoCond.IgualQue, G.AddParam("n", 3, Q.eTipoDato.ValInt)))
                Dim Sel As cSelect_ = G.Build_And_Execute_Select
                Assert.Equal("ANA", Sel.Campo("mayus"))
                Assert.Equal(5.5D, CDec(Sel.Campo("imp")))
                Assert.Equal("ana-3", Sel.Campo("etiqueta"))
                Assert.Equal(2024, CInt(Sel.Campo("anio")))

                Dim Totales As Q = BD.NewQueryGenerator
                Totales.Table = Tabla
                ' COUNT with no arguments counts all 3 rows. MAX of importe skips the NULL and
                ' gives 10.
                Totales.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FCOUNTX, New Object() {}, "n"))
                Totales.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FMAX, "importe", "mayor"))
                Sel = Totales.Build_And_Execute_Select
                Assert.Equal(3, CInt(Sel.Campo("n")))
                Assert.Equal(10D, CDec(Sel.Campo("mayor")))

                ' LOWER takes the alias and the order, its column the table, and ORDER BY leaves
                ' the alias out; one OR group alone is the whole condition.
                Dim Minus As Q = BD.NewQueryGenerator
                Minus.Table = Tabla
                Minus.AddColumna(New Q.cExpColToLower("nombre", "minus", Tabla))
                Minus.OrderBy.Add(New Q.cExpColToLower("nombre", "orden", Tabla, Q.eTipoOrderBy.DESC))
                Minus.WhereCondition = New Q.cBooleanExp
                ' An OR of id = 1 and id = 2 added to an empty condition is the whole WHERE.
                ' Ordering by lower name descending gives "luis" before "ana".
                Minus.WhereCondition.AddCond(New Q.cBooleanExp({New Q.cCond("id", Q.eTipoCond.IgualQue, "1"), New Q.cCond("id", Q.eTipoCond.IgualQue, "2")}, Q.eBooleanCond.BoolOr))
                Assert.Equal({"luis", "ana"}, Db.Columna(Minus.Build_And_Execute_Select, "minus"))
            End Sub)
    End Sub

    <Fact>
    Public Sub JoinGroupByHavingUnionAndSubselectRun()
        Dim BD As cbasedatos = Db.AbrirPg()
        ConDatos(BD,
            Sub(Tabla)
                Dim G As Q = BD.NewQueryGenerator
                G.Table = Tabla
                G.AliasAs = "a"
                ' A self join on LOWER(nombre) pairs "Ana" and "ana" with each other and
                ' themselves. Ids 1 and 3 get 2 matches each, and id 2 gets 1.
                G.AddJoin(New Q.cJoin("b", Tabla, Q.eTipoJoin.InnerJoin, New Q.cCond(New Q.cExpFuncion(Q.cExpFuncion.FLOWER, "a.nombre"), Q.eTipoCond.IgualQue, New Q.cExpFuncion(Q.cExpFuncion.FLOWER, "b.nombre"))))
                G.AddColumna("a.id")
                G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FCOUNTX, New Object() {}, "n"))
                G.GroupBy.Add(New Q.cExpCol("id", "", "a"))
                ' HAVING COUNT(*) > 1 drops id 2 and leaves 1:2 and 3:2.
                G.Having.AddCond(New Q.cCond(New Q.cExpFuncion(Q.cExpFuncion.FCOUNTX, New Object() {}), Q.eTipoCond.MayorQue, "1"))

                Dim Sub1 As Q = BD.NewQueryGenerator
                Sub1.Table = Tabla
                Sub1.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FMAX, "id"))
                Dim U As Q = BD.NewQueryGenerator
                U.Table = Tabla
                U.AddColumna("id")
                U.AddColumna("0")
                ' The union part selects the row whose id equals the subselect's MAX(id), 3, with
                ' a constant 0. That adds 3:0.
                U.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Q.eTipoCond.IgualQue, New Q.cExpSubselect(Sub1)))
                G.Unions.Add(U)
                ' Ordering by positions 1 then 2 puts 3:0 before 3:2.
                G.OrderBy.Add(New Q.cExp("1"))
                G.OrderBy.Add(New Q.cExp("2"))

                Dim Sel As cSelect_ = G.Build_And_Execute_Select
                ' Columna reads its cursor to EOF, so the second column comes from a second run of
                ' the same generator.
                Assert.Equal({"1:2", "3:0", "3:2"}, Db.Columna(Sel, 0).Zip(Db.Columna(G.Build_And_Execute_Select, 1), Function(A, B) A & ":" & B))
            End Sub)
    End Sub

    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.oracle)>
    Public Sub InsertUpdateDeleteAndNewId(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        ' The identity column is declared for each dialect, so both runs start numbering at 1.
        Db.ConTabla(BD, If(Conexion = enumtipoconexion.oracle, "id INT GENERATED BY DEFAULT AS IDENTITY, nombre VARCHAR(20)", "id SERIAL, nombre VARCHAR(20)"),
            Sub(Tabla)
                Dim Ins As Q = BD.NewQueryGenerator
                Ins.Table = Tabla
                Ins.AddValue("nom", "uno", Q.eTipoDato.ValStr, "nombre")
                ' The insert returns the new id as text. Changing Values(0) and running the same
                ' generator again inserts a second row, which gets "2".
                Assert.Equal("1", Ins.Build_And_Execute_Insert_And_GetId("id"))
                Ins.Values(0).Value = "dos"
                Assert.Equal("2", Ins.Build_And_Execute_Insert_And_GetId("id"))

                Dim Upd As Q = BD.NewQueryGenerator
                Upd.TipoOperacion = Q.eTipoOperacion.ToUpdate_
                Upd.Table = Tabla
                Upd.AddValue("nom", "UNO", Q.eTipoDato.ValStr, "nombre")
                Upd.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Q.eTipoCond.IgualQue, Upd.AddParam("id", 1, Q.eTipoDato.ValInt)))
                ' Build_And_Execute returns Nothing for an update.
                Assert.Null(Upd.Build_And_Execute)

                Dim Del As Q = BD.NewQueryGenerator
                Del.TipoOperacion = Q.eTipoOperacion.ToDelete_
                Del.Table = Tabla
                Del.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Q.eTipoCond.IgualQue, Del.AddParam("id", 2, Q.eTipoDato.ValInt)))
                Del.Build_And_Execute()

                ' After the update of id 1 and the delete of id 2, one row remains.
                Assert.Equal({"UNO"}, Db.Columna(New cSelect_(BD, "SELECT nombre FROM " & Tabla), 0))
            End Sub)
    End Sub

    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    Public Sub ParametersBindToTheirPlaceInTheText(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        ConDatos(BD,
            Sub(Tabla)
                ' Parte builds "SELECT id … WHERE id <cond> <param>" as a new generator, with a
                ' parameter of the given name.
                Dim Parte = Function(Cond As Q.eTipoCond, Valor As Object, Nombre As String) As Q
                                Dim G As Q = BD.NewQueryGenerator
                                G.Table = Tabla
                                G.AddColumna("id")
                                G.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Cond, G.AddParam(Nombre, Valor, Q.eTipoDato.ValInt)))
                                Return G
                            End Function
                ' Unnamed parameters of a union part do not take the outer query's names.
                Dim U As Q = Parte(Q.eTipoCond.IgualQue, 2, String.Empty)
                U.Unions.Add(Parte(Q.eTipoCond.IgualQue, 3, String.Empty))
                U.OrderBy.Add(New Q.cExp("1"))
                Assert.Equal({"2", "3"}, Db.Columna(U.Build_And_Execute_Select, 0))
                ' Over ODBC each "?" takes the value written in its place.
                Dim Nombrados As Q = Parte(Q.eTipoCond.IgualQue, 1, "a")
                Nombrados.Unions.Add(Parte(Q.eTipoCond.IgualQue, 3, "b"))
                Nombrados.Unions.Add(Parte(Q.eTipoCond.MenorQue, 2, "c"))
                ' The parts return 1, 3 and 1 (id < 2). The union drops the repeated 1, and the
                ' rows are sorted in memory because there is no ORDER BY.
                Assert.Equal({"1", "3"}, Db.Columna(Nombrados.Build_And_Execute_Select, 0).OrderBy(Function(S) S))

                Dim Rango = Function(G As Q) As Q
                                G.Table = Tabla
                                ' "hasta" is added before "desde" but appears after it in the
                                ' text.
                                Dim Hasta As Q.cParam = G.AddParam("hasta", 2, Q.eTipoDato.ValInt)
                                G.WhereCondition = New Q.cBooleanExp({New Q.cCond("id", Q.eTipoCond.MayorOIgualQue, G.AddParam("desde", 1, Q.eTipoDato.ValInt)), New Q.cCond("id", Q.eTipoCond.MenorOIgualQue, Hasta)})
                                Return G
                            End Function
                ' A union part's own parameters keep the order of its text too.
                Dim EnRango As Q = Rango(BD.NewQueryGenerator)
                EnRango.AddColumna("id")
                Dim ConRango As Q = Parte(Q.eTipoCond.IgualQue, 3, "a")
                ConRango.Unions.Add(EnRango)
                ' Id 3 from the outer part and ids 1 and 2 from the range part.
                Assert.Equal({"1", "2", "3"}, Db.Columna(ConRango.Build_And_Execute_Select, 0).OrderBy(Function(S) S))
                Dim Upd As Q = Rango(BD.NewQueryGenerator)
                Upd.AddValue("nom", "x", Q.eTipoDato.ValStr, "nombre")
                ' The range 1..2 sets nombre to "x" on ids 1 and 2, and id 3 keeps "ana".
                Upd.Build_And_Execute_Update()
                Assert.Equal({"x", "x", "ana"}, Db.Columna(New cSelect_(BD, "SELECT nombre FROM " & Tabla & " ORDER BY id"), 0))
                ' A delete runs whatever operation the generator was left at.
                Assert.Equal(2, Rango(BD.NewQueryGenerator).Build_And_Execute_Delete())
                Assert.Equal({"3"}, Db.Columna(New cSelect_(BD, "SELECT id FROM " & Tabla), 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub QuerySetInATransactionKeepsAllOrNothing()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT PRIMARY KEY",
            Sub(Tabla)
                Dim Conjunto As Func(Of Integer(), cQuerySet) =
                    Function(Ids)
                        ' Each call builds a set with one insert per id inside a single
                        ' transaction.
                        Dim S As New cQuerySet With {.UseTransaction = True}
                        For Each Id In Ids
                            Dim G As Q = S.Add(BD.NewQueryGenerator)
                            G.TipoOperacion = Q.eTipoOperacion.ToInsert_
                            G.Table = Tabla
                            G.AddValue("id", Id, Q.eTipoDato.ValInt, "id")
                        Next
                        Return S
                    End Function
                Conjunto({1, 2}).Build_And_Execute(BD)
                ' The second set inserts 3 and then fails on the duplicate key 1. Because it is
                ' one transaction, 3 is gone too.
                Assert.ThrowsAny(Of Exception)(Sub() Conjunto({3, 1}).Build_And_Execute(BD))
                Assert.Equal({"1", "2"}, Db.Columna(New cSelect_(BD, "SELECT id FROM " & Tabla & " ORDER BY id"), 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub QuerySetRunsAsOneScriptWithEachQuerysOwnValues()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "nombre VARCHAR(5), n INT",
            Sub(Tabla)
                Dim S As New cQuerySet
                For Each Fila In {New Object() {"sA", 10}, New Object() {"sB", 20}}
                    Dim G As Q = S.Add(BD.NewQueryGenerator)
                    G.TipoOperacion = Q.eTipoOperacion.ToInsert_
                    G.Table = Tabla
                    ' Unnamed parameters in several generators of one script still keep their own
                    ' values, so the rows read "sA10" and "sB20".
                    G.AddValue(String.Empty, Fila(0), Q.eTipoDato.ValStr, "nombre")
                    G.AddValue(String.Empty, Fila(1), Q.eTipoDato.ValInt, "n")
                Next
                Assert.True(S.Build_And_Execute_As_Script(BD))
                Assert.Equal({"sA10", "sB20"}, Db.Columna(New cSelect_(BD, "SELECT nombre || n FROM " & Tabla & " ORDER BY n"), 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub StringExpressionsGiveTheirTableAndAlias()
        ' The text splits at the dot and at "as" into table, name and alias.
        Dim Col As Q.cExpCol = Assert.IsType(Of Q.cExpCol)(Q._Str2Expresion("t.importe as total"))
        Assert.Equal({"t", "importe", "total"}, {Col.Table, Col.Nombre, Col.AliasAs})
        Dim Params As New List(Of Q.cParam) From {New Q.cParam("ID", 5)}
        ' "@id" finds the parameter named "ID" in the list, and the very same object is returned.
        Dim Par As Q.cExpParameter = Assert.IsType(Of Q.cExpParameter)(Q._Str2Expresion("@id AS pid", Params, New List(Of Q.cParam2Insert)))
        Assert.Same(Params(0), Par.Param)
        Assert.Equal("pid", Par.AliasAs)
        ' A bare word becomes a column expression with that name.
        Assert.Equal("SUMA", Q._Str2Expresion("SUMA").Nombre)
    End Sub

    <Fact>
    Public Sub NowAsksTheServerInTheDialectOfTheDatabase()
        Dim BD As cbasedatos = Db.AbrirCon(enumtipoconexion.odbc)
        ' cDebugBd(10) collects the statements run, and Extract takes them out one at a time.
        BD.debug = New cDebugBd(10)
        BD.Now()
        Dim Traza As CDebugItem = BD.debug.Extract
        Assert.Equal("SELECT NOW();", Traza.SQl)
        Assert.Equal("", Traza.Err)
        BD.Cerrar()

        ' The DB2 object comes from the type names in the connection string. With exceptions off,
        ' its failed call still leaves its text in the trace.
        Dim Db2 As cbasedatos = cbasedatos.GetApropiateBDObject(New cConexionString("x", ".net", "odbc", "db2"))
        Db2.debug = New cDebugBd(10)
        Db2.lanzarexcepciones = False
        Db2.Now()
        Assert.Equal("SELECT current timestamp FROM sysibm.sysdummy1;", Db2.debug.Extract.SQl)
    End Sub

    <Fact>
    Public Sub SqlServerAndOracleTexts()
        ' Texto only builds the SQL, so these dialects are checked without a server.
        Dim Texto = Function(BD As cbasedatos) As cSelect_
                        Dim G As Q = BD.NewQueryGenerator
                        G.Table = "Pedidos"
                        G.Top = 2
                        G.AddColumna(New Q.cExpCol("Fecha Alta"))
                        G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.FISNULL, New Object() {"importe", 0}, "imp"))
                        G.AddColumna(New Q.cExpFuncion(Q.cExpFuncion.OpCONCAT, New Object() {"a", "b"}))
                        G.WhereCondition = New Q.cBooleanExp(New Q.cCond("id", Q.eTipoCond.IgualQue, G.AddParam("id", 7, Q.eTipoDato.ValInt)))
                        Return G.Build_SQL
                    End Function
        Dim Sql As cSelect_ = Texto(New cBDSqlServer(New cConexionString("Server=x")))
        ' SQL Server gets TOP, square brackets, ISNULL, + for concatenation, and @ parameters.
        Assert.Equal("SELECT TOP 2 [Fecha Alta] ,ISNULL(importe, 0) imp ,(a + b) FROM Pedidos WHERE (id = @id)", Normaliza(Sql.Query))
        ' The Integer 7 given as ValInt is kept as a Long.
        Assert.Equal(7L, Sql.Paramters("id"))
        Assert.Equal(7L, Sql.GetParamValue("id"))
        Dim Ins As Q = New cBDSqlServer(New cConexionString("Server=x")).NewQueryGenerator
        Ins.Table = "Pedidos"
        Ins.AddValue("n", "x", Q.eTipoDato.ValStr, "nombre")
        ' Asking for the id adds SCOPE_IDENTITY after the insert.
        Assert.EndsWith("SELECT SCOPE_IDENTITY() id;", Normaliza(Ins.Build_Insert("id").Query))
        Dim Ora As cSelect_ = Texto(New cBDOracle(New cConexionString("x", eEstilocadenadeconexion.dotnet, enumtipoconexion.oracle, enumtipoBaseDeDatos.oracle)))
        ' Oracle gets double quotes, NVL, ||, : parameters, and FETCH FIRST in place of TOP.
        Assert.Equal("SELECT ""Fecha Alta"" ,NVL(importe, 0) imp ,(a || b) FROM Pedidos WHERE (id = :id) FETCH FIRST 2 ROWS ONLY", Normaliza(Ora.Query))
    End Sub

    Private Shared Function Normaliza(ByVal Sql As String) As String
        ' Collapses whitespace and spaces inside parentheses, so only the words are compared.
        Return Text.RegularExpressions.Regex.Replace(Sql, "\s+", " ").Replace("( ", "(").Replace(" )", ")").Trim
    End Function

End Class
