''' <summary>
''' The library as a caller first meets it: a provider chosen from the connection string, and a
''' select with a parameter on PostgreSQL and on the Oracle class through its stand-in.
''' </summary>
Public Class BuildTests

    <Fact>
    Public Sub PostgreSqlSelectThroughGetApropiateBDObject()
        Dim BD As cbasedatos = Db.AbrirPg()
        Assert.IsType(Of cBDPgSQL)(BD)
        Db.ConTabla(BD, "id INT, nombre VARCHAR(20)",
            Sub(Tabla)
                BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (@a, @b)", -1, False, CDebugItem.eTipoCodigo._Sin_Definir, "", Db.Parametros("a", 1, "b", "uno"))
                Dim Sel As New cSelect_(BD, "SELECT nombre FROM " & Tabla & " ORDER BY id")
                Assert.Equal("uno", Sel.Campo("nombre"))
                Sel.MoveNext()
                Assert.True(Sel.EOF)
            End Sub)
    End Sub

    <Fact>
    Public Sub OracleClassSelectsWithANamedParameterOnTheStandIn()
        Dim BD As cbasedatos = Db.AbrirOracle()
        Assert.IsType(Of cBDOracle)(BD)
        Db.ConTabla(BD, "id INT, nombre VARCHAR(20)",
            Sub(Tabla)
                For Each Fila In {New Object() {1, "uno"}, New Object() {2, "dos"}}
                    BD.EjecutarComando("INSERT INTO " & Tabla & " VALUES (:a, :b)", -1, False, CDebugItem.eTipoCodigo._Sin_Definir, "", Db.Parametros("a", Fila(0), "b", Fila(1)))
                Next
                Dim Tbl As DataTable = BD.AbrirSelect("SELECT nombre FROM " & Tabla & " WHERE id = :id", -1, False, CDebugItem.eTipoCodigo._Sin_Definir, "", Db.Parametros("id", 2))
                Assert.Equal(1, Tbl.Rows.Count)
                Assert.Equal("dos", Tbl.Rows(0)(0))
            End Sub)
    End Sub

End Class
