Imports Tipo = _Comunes.CDebugItem.eTipoCodigo

''' <summary>
''' Tracing of every statement and the separate log database.
''' </summary>
Public Class TrazaTests

    <Fact>
    Public Sub EachStatementIsTracedWithItsParametersTimeAndError()
        Dim BD As cbasedatos = Db.AbrirPg()
        ' With a capacity of 2, only the two most recent items are kept.
        BD.debug = New cDebugBd(2)
        ' pg_sleep(1.2) makes the recorded time at least 1200 ms. The parameter appears in the
        ' extra info as "n:=5".
        BD.AbrirSelect("SELECT @n AS n FROM pg_sleep(1.2)", -1, False, "lenta", Db.Parametros("n", 5))
        Dim Lenta As CDebugItem = BD.debug.Extract
        Assert.Equal("SELECT @n AS n FROM pg_sleep(1.2)", Lenta.SQl)
        Assert.Equal("lenta", Lenta.Info)
        Assert.Contains("n:=5", Lenta.AdicionaInfo2Debug)
        Assert.InRange(Lenta.Mseg, 1200, 60000)

        ' With exceptions off, the failing statement is traced but does not throw. The next two
        ' push it out, so only SELECT 2 and SELECT 3 remain, then Nothing.
        BD.lanzarexcepciones = False
        BD.EjecutarComando("SELECT * FROM no_existe", -1, False, Tipo.Aviso)
        BD.EjecutarComando("SELECT 2")
        BD.EjecutarComando("SELECT 3")
        Dim Primero As CDebugItem = BD.debug.Extract
        Assert.Equal("SELECT 2", Primero.SQl)
        Assert.Equal("SELECT 3", BD.debug.Extract.SQl)
        Assert.Null(BD.debug.Extract)

        BD.EjecutarComando("SELECT * FROM no_existe", -1, False, Tipo.Aviso)
        Dim Fallo As CDebugItem = BD.debug.Extract
        ' The error text names the missing table and keeps the code type passed in.
        Assert.Contains("no_existe", Fallo.Err)
        Assert.Equal(Tipo.Aviso, Fallo.Tipo)

        ' After Pause, statements are no longer recorded.
        BD.debug.Pause()
        BD.EjecutarComando("SELECT 4")
        Assert.Null(BD.debug.Extract)
        BD.Cerrar()

        ' Many items in one millisecond come out in the order they were added.
        Dim Muchos As New cDebugBd(1000)
        ' 300 items fit in a capacity of 1000 and come out in the order they were added.
        For I As Integer = 0 To 299
            Muchos.Add(I.ToString, Tipo._Sin_Definir, "")
        Next
        For I As Integer = 0 To 299
            Assert.Equal(I.ToString, Muchos.Extract.SQl)
        Next

        ' SQL Server's trace of a NULL parameter, read from its failed run.
        Dim Sql As New cBDSqlServer(New cConexionString("Server=x")) With {.debug = New cDebugBd(10), .lanzarexcepciones = False}
        ' The run fails against server "x". Its trace still declares @a with type "?" and sets it
        ' to NULL.
        Sql.AbrirSelect("SELECT @a", -1, False, Tipo._Sin_Definir, "", Db.Parametros("a", Nothing))
        Assert.Equal(" DECLARE @a AS ?" & vbCrLf & " SET @a=NULL;", Sql.debug.Extract.AdicionaInfo2Debug.TrimEnd)
    End Sub

    <Fact>
    Public Sub TheLogDatabaseTakesStatementsSelectsAndQueries()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id SERIAL, texto VARCHAR(20)",
            Sub(Tabla)
                ' The table created through BD is reached through the LOG calls here.
                BD.EjecutarComandoLOG("INSERT INTO " & Tabla & " (texto) VALUES (@t)", Params:=Db.Parametros("t", "uno"))
                Dim Sel As New cSelect_ With {.Query = "SELECT COUNT(*) FROM " & Tabla}
                ' Given a cSelect_, the call returns the scalar count, 1.
                Assert.Equal(1L, BD.EjecutarComandoLOG(Sel))

                Dim Q As cQueryGen = BD.NewQueryGeneratorLOG
                Q.TipoOperacion = cQueryGen.eTipoOperacion.ToInsert_
                Q.Table = Tabla
                Q.AddValue("t", "dos", cQueryGen.eTipoDato.ValStr, "texto")
                ' Given a generator, the call returns 0 here, yet the insert happens, as the count
                ' of 2 shows.
                Assert.Equal(0, BD.EjecutarComandoLOG(Q))
                Assert.Equal(2L, BD.EjecutarComandoLOG(Sel))
            End Sub)
    End Sub

End Class
