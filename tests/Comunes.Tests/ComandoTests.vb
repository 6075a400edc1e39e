Imports Tipo = _Comunes.CDebugItem.eTipoCodigo

''' <summary>
''' Selects, cursors, commands, transactions and stored procedures on PostgreSQL, ODBC and the
''' Oracle class on its stand-in.
''' </summary>
Public Class ComandoTests

    ''' <summary>
    ''' Counts rows through a fresh cSelect_. It is used after commits and rollbacks to see what the
    ''' database kept.
    ''' </summary>
    Private Shared Function Cuenta(ByVal BD As cbasedatos, ByVal Tabla As String) As Integer
        Return CInt(New cSelect_(BD, "SELECT COUNT(*) FROM " & Tabla).Campo(0))
    End Function

    <Fact>
    Public Sub SelectsWithParametersAndTheCursorReaders()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT, nombre VARCHAR(20), activo BOOLEAN, alta TIMESTAMP",
            Sub(Tabla)
                ' One row is full, one is partly null, and one has only id set, so the readers are
                ' tried on both values and nulls.
                Db.Insertar(BD, Tabla, "id, nombre, activo, alta",
                            New Object() {1, "Ana", True, New Date(2024, 1, 15, 10, 30, 0)},
                            New Object() {2, "Luis", False, Nothing},
                            New Object() {3, Nothing, Nothing, Nothing})
                ' Parameters are written @name; with desde = 1, ids 2 and 3 match.
                Dim T As DataTable = BD.AbrirSelect("SELECT id FROM " & Tabla & " WHERE id > @desde ORDER BY id", -1, False, Tipo._Sin_Definir, "", Db.Parametros("desde", 1))
                Assert.Equal(2, T.Rows.Count)

                Dim Sel As New cSelect_(BD, "SELECT * FROM " & Tabla & " ORDER BY id")
                Assert.Equal(3, Sel.Count)
                Assert.True(Sel.CampoBool("activo"))
                Assert.Equal(New Date(2024, 1, 15, 10, 30, 0), Sel.CampoFecha("alta"))
                ' CampoAlvavexFecha prints the date as day/month/year.
                Assert.Equal("15/01/2024", Sel.CampoAlvavexFecha("alta").ToString)
                ' For a column the result lacks, CampoSiExiste returns its default instead of
                ' failing.
                Assert.Equal("sin", Sel.CampoSiExiste("falta", "sin"))
                ' The last row has only id set, so each reader below meets a null except the one
                ' for id.
                Sel.MoveLast()
                Assert.True(CBool(Sel.CampoIsNull("nombre")))
                Assert.Equal(3, CInt(Sel.CampoNum("id", -1)))
                ' A null value yields the given default, -1.
                Assert.Equal(-1, Sel.CampoNum("nombre", -1))
                Assert.False(Sel.CampoBoolSiExiste("activo", True, False))
                Sel.MoveNext()
                Assert.True(Sel.EOF)
                ' ExisteDato searches every row whatever the cursor position, matches text without
                ' case, and leaves the cursor at EOF.
                Assert.True(Sel.ExisteDato("LUIS", "nombre"))
                Assert.True(Sel.ExisteDato(2, "id"))
                Assert.False(Sel.ExisteDato(7, "id"))
                Assert.True(Sel.EOF)
            End Sub)
    End Sub

    <Fact>
    Public Sub ReadingThroughADataReaderRenamesRepeatedColumns()
        Dim BD As cbasedatos = Db.AbrirPg()
        BD.IsolationLevelNoLock = True
        Dim T As DataTable = BD.AbrirSelect("SELECT 1 AS id, NULL AS id, 'x' AS n")
        ' A repeated column name gets a numeric prefix, so the second "id" becomes "1id".
        Assert.Equal({"id", "1id", "n"}, T.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal(1, T.Rows(0)("id"))
        ' An empty result is an empty table, not Nothing.
        Assert.Equal(0, BD.AbrirSelect("SELECT 1 AS id WHERE 1 = 0").Rows.Count)
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub ForzarRollbackRunsWithoutKeepingTheEffects()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT",
            Sub(Tabla)
                ' The True argument runs the statement and then rolls it back. The RETURNING row
                ' is seen, yet the final count is 0.
                Dim T As DataTable = BD.AbrirSelect("WITH n AS (INSERT INTO " & Tabla & " VALUES (1) RETURNING id) SELECT id FROM n", -1, True)
                Assert.Equal(1, T.Rows.Count)
                ' The command still reports the one row it affected before the rollback.
                Assert.Equal(1, BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (2)", -1, True))
                Dim Escalar As Object = Nothing
                Assert.True(BD.EjecutarEscalar("INSERT INTO " & Tabla & " VALUES (3) RETURNING id", Escalar, -1, True))
                Assert.Equal(3, Escalar)
                Assert.Equal(0, Cuenta(BD, Tabla))
            End Sub)
    End Sub

    <Fact>
    Public Sub CommandsScriptsAndScalars()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT",
            Sub(Tabla)
                Assert.Equal(2, BD.EjecutarComando("INSERT INTO " & Tabla & " SELECT generate_series(1, 2)"))
                BD.EjecutarScript("INSERT INTO " & Tabla & " VALUES (@a); INSERT INTO " & Tabla & " VALUES (@a)", -1, False, Tipo._Sin_Definir, "", Db.Parametros("a", 9))
                Dim Total As Object = Nothing
                Assert.True(BD.EjecutarEscalar("SELECT SUM(id) FROM " & Tabla, Total))
                ' The values are 1 + 2 + 9 + 9 = 21. PostgreSQL's SUM over INT is a bigint, hence
                ' 21L.
                Assert.Equal(21L, Total)

                ' With exceptions off, a failing command returns 0 and keeps its message in
                ' ultimoerror, and a failing select returns Nothing.
                BD.lanzarexcepciones = False
                Assert.Equal(0, BD.EjecutarComando("INSERT INTO no_existe VALUES (1)"))
                Assert.Contains("no_existe", BD.ultimoerror)
                Assert.Null(BD.AbrirSelect("SELECT * FROM no_existe"))
                Assert.True(BD.HayError)
                Assert.NotNull(BD.AbrirSelect("SELECT 1"))
                ' HayError reflects only the last call: a good select clears it.
                Assert.False(BD.HayError)
            End Sub)
    End Sub

    ''' <summary>
    ''' A repeated id fails only at the commit.
    ''' </summary>
    Private Const Unico As String = "id INT UNIQUE DEFERRABLE INITIALLY DEFERRED"

    ''' <summary>
    ''' The deferred unique constraint lets a duplicate insert succeed and fail only at
    ''' CommitTransaction, on both providers.
    ''' </summary>
    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    Public Sub TransactionsCommitAndRollBack(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        Db.ConTabla(BD, Unico,
            Sub(Tabla)
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (1)")
                BD.CommitTransaction()
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (2)")
                BD.rollbacktransaction()
                Assert.Equal(1, Cuenta(BD, Tabla))
                ' A commit that the database refuses is reported.
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (1)")
                ' Repeating id 1 must throw at commit, and the count staying at 1 shows nothing
                ' from that transaction was kept.
                Assert.ThrowsAny(Of Exception)(Sub() BD.CommitTransaction())
                Assert.Equal(1, Cuenta(BD, Tabla))
            End Sub)
    End Sub

    <Fact>
    Public Sub OracleTransactionsNestAndCommitOnTheLastCommit()
        Dim BD As cbasedatos = Db.AbrirOracle()
        ' A second connection sees only committed rows, so it shows when an outer commit really
        ' takes effect.
        Dim Otra As cbasedatos = Db.AbrirOracle()
        Db.ConTabla(BD, Unico,
            Sub(Tabla)
                BD.BeginTransaction()
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (1)")
                ' After two BeginTransaction calls, the first commit only closes one level, so the
                ' other connection still counts 0.
                BD.CommitTransaction()
                Assert.Equal(0, Cuenta(Otra, Tabla))
                BD.CommitTransaction()
                Assert.Equal(1, Cuenta(Otra, Tabla))

                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (2)")
                BD.rollbacktransaction()
                Assert.Equal(1, Cuenta(Otra, Tabla))

                ' An inner rollback makes the last commit roll back; the next transaction commits.
                BD.BeginTransaction()
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (13)")
                ' The inner rollback makes the outer commit undo both 13 and 14, so the count
                ' stays 1.
                BD.rollbacktransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (14)")
                BD.CommitTransaction()
                Assert.Equal(1, Cuenta(Otra, Tabla))
                ' The next transaction starts afresh and commits 15, giving 2.
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (15)")
                BD.CommitTransaction()
                Assert.Equal(2, Cuenta(Otra, Tabla))

                ' A refused commit is reported and its transaction dropped; the next one commits.
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (1)")
                ' The repeated 1 fails at commit. The following transaction, with 16, commits
                ' normally and gives 3.
                Assert.ThrowsAny(Of Exception)(Sub() BD.CommitTransaction())
                BD.BeginTransaction()
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (16)")
                BD.CommitTransaction()
                Assert.Equal(3, Cuenta(Otra, Tabla))
            End Sub)
        Otra.Cerrar()
    End Sub

    <Fact>
    Public Sub StoredProcedureWithANullArgument()
        Dim BD As cbasedatos = Db.AbrirPg()
        ' A random suffix gives each run its own function name.
        Dim Funcion As String = "f_" & Guid.NewGuid.ToString("N").Substring(0, 12)
        BD.EjecutarComando("CREATE FUNCTION " & Funcion & "(a INT, b TEXT) RETURNS TABLE (r TEXT) AS $$ SELECT COALESCE(b, 'nulo') || a $$ LANGUAGE sql")
        Try
            Assert.True(BD.ExisteLaFuncion(Funcion))
            ' The Nothing argument must reach the function as SQL NULL, so COALESCE yields 'nulo'
            ' followed by 7.
            Dim Sel As cSelect_ = BD.EjecutarPA(Funcion, Db.Parametros("a", 7, "b", Nothing), Tipo._Sin_Definir, "", -1)
            Assert.Equal("nulo7", Sel.Campo("r"))
        Finally
            BD.EjecutarComando("DROP FUNCTION " & Funcion)
            BD.Cerrar()
        End Try
    End Sub

End Class
