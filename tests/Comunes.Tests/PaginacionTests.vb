''' <summary>
''' Pages kept in memory and pages asked of the database, and several result sets at once.
''' </summary>
Public Class PaginacionTests

    <Fact>
    Public Sub PagesInMemorySkipRepeatedIds()
        Dim BD As cbasedatos = Db.AbrirPg()
        Dim Sql As String = "SELECT * FROM (VALUES (1), (1), (2), (3), (4)) AS v(id)"
        ' The five rows hold ids 1, 1, 2, 3, 4. Without DISTINCT, a page size of 2 gives ceiling(5
        ' / 2) = 3 pages, and page 3 holds id 4.
        Dim Todas As New cSelectPaginacionManual_(BD, Sql, False, "id")
        Todas.PageSize = 2
        Assert.Equal(3, Todas.PageCount)
        Todas.AbsolutePage = 3
        Assert.Equal(4, CInt(Todas.Campo("id")))
        ' Asking for page 9 lands on the last page, 3.
        Todas.AbsolutePage = 9
        Assert.Equal(3, Todas.AbsolutePage)
        Assert.Equal(4, CInt(Todas.Campo("id")))

        ' With DISTINCT on id the repeated 1 counts once. That gives 4 rows, 2 pages, and page 2
        ' starting at id 3.
        Dim Distintas As New cSelectPaginacionManual_(BD, Sql, True, "id")
        Distintas.PageSize = 2
        Assert.Equal(4, Distintas.Count)
        Assert.Equal(2, Distintas.PageCount)
        Distintas.AbsolutePage = 2
        Assert.Equal(3, CInt(Distintas.Campo("id")))
        Assert.Equal(2, Distintas.AbsolutePage)

        ' A page past the end lands on the last page.
        Dim Sel As New cSelect_(BD, "SELECT id FROM generate_series(1, 25) AS id ORDER BY id")
        ' 25 rows at 10 per page make 3 pages, so page 4 lands on page 3 and the cursor is not at
        ' EOF.
        Sel.PageSize = 10
        Sel.AbsolutePage = 4
        Assert.False(Sel.EOF)
        Assert.Equal(3, Sel.AbsolutePage)
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub PagesFromTheDatabaseAndOnePastTheEnd()
        Dim BD As cbasedatos = Db.AbrirPg()
        ' The ids run 5, 4, 3, 2, 1. Page 2 at size 2 starts at id 3, and Count still reports all
        ' 5 rows.
        Dim Pag As New cSelectPaginacionEnBD_(BD, "SELECT id FROM generate_series(1, 5) AS id ORDER BY id DESC", " ORDER BY id DESC")
        Pag.PageSize = 2
        Pag.IrAPagina(2)
        Assert.Equal(5, Pag.Count)
        Assert.Equal(3, Pag.PageCount)
        Assert.Equal(3, CInt(Pag.Campo("id")))
        ' Unlike paging in memory, a page past the end is not moved back: the cursor is at EOF
        ' with Count 0.
        Pag.AbsolutePage = 4
        Assert.True(Pag.EOF)
        Assert.Equal(0, Pag.Count)
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub SeveralResultSetsAreAppendedByPosition()
        Dim BD As cbasedatos = Db.AbrirPg()
        Dim Sel As New cSelectDataset_
        ' All three result sets are kept as tables, even the empty third one. Rows are appended by
        ' column position, so the second set's row reads under the first set's name "b".
        Assert.True(Sel.Open_(BD, "SELECT 1 AS a, 'x' AS b; SELECT 2, 'y'; SELECT 0 WHERE FALSE"))
        Assert.Equal(3, Sel.Dataset.Tables.Count)
        Assert.Equal(2, Sel.Count)
        Assert.True(Sel.ContieneAlgunResultado)
        Sel.MoveNext()
        Assert.Equal("y", Sel.Campo("b"))
        BD.Cerrar()
    End Sub

End Class
