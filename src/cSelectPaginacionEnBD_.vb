''' <summary>
''' Pages in the database: each page is a new query that returns only its rows plus the total row
''' count.
''' </summary>
<Serializable()> _
Public Class cSelectPaginacionEnBD_
    Inherits cSelectPaginacionManual_

#Region " Atributos "

    ''' <summary>
    ''' The ORDER BY text fills both OVER() and the end, so numbering and output order agree.
    ''' COUNT(id) repeats the total on every row, so the query must expose a column named id. Page 3
    ''' at 20 rows gives rows 41 to 60.
    ''' </summary>
    Private Const OVERQUERY As String = "SELECT * FROM (SELECT *,ROW_NUMBER() OVER([SUSTITUIRXORDERBY]) AS QUERYPAGINATION_ROWNUMBER, COUNT(id) over() as QUERYPAGINATION_TOTALCOUNT FROM ([SUSTITUIRXSQL]) AS MYSQL ) AS TBL  WHERE QUERYPAGINATION_ROWNUMBER BETWEEN ((@PageNumber - 1) * @RowspPage + 1) AND (@PageNumber * @RowspPage) [SUSTITUIRXORDERBY]"

    Protected pPaginaActual As Integer = -1
    Protected pTimeout As Integer = -1
    Protected pDbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir
    Protected pInfo As String = String.Empty
    Protected pOrderBy As String = String.Empty

    Protected pOriginalSQL As String = String.Empty

    Protected pBaseDatos As cbasedatos = Nothing

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Total rows over all pages, not the rows on the loaded page.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return Me.NumRowsRealesEnTotal
        End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' CONSTRUCTOR
    ''' </summary>
    ''' <param name="BD">Conexión a la base de datos. Sirve para liberarla</param>
    ''' <param name="SQL">Consulta SQL que se ejecutara</param>
    ''' <param name="OrderBy">Formato " ORDER BY campo asc/desc [,n campo asc/desc]</param>    
    ''' <param name="TimeOut">Valos del timeout. La referencia en segundos</param>
    ''' <param name="DbgTipo">Tipo de errores a mostrar en la traza</param>
    ''' <param name="Info">Información básica de la consulta a mostrar en la traza de ejecución</param>
    ''' <remarks>EL ORDEN ES IMPORTANTE (este erro me mata)</remarks>
    Public Sub New(ByRef BD As cbasedatos, ByVal SQL As String, ByVal OrderBy As String, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir, Optional ByVal Info As String = "")
        'EL ORDEN ES IMPORTANTE (este erro me mata)
        Me.pOriginalSQL = SQL.Replace(OrderBy, String.Empty)
        ' Replace is exact and case-sensitive, so only OrderBy text written the same way in SQL is
        ' removed. The ordering then lives only in OVERQUERY.
        Me.pOrderBy = OrderBy
        Me.pTimeout = TimeOut
        Me.pDbgTipo = DbgTipo
        Me.pInfo = Info
        Me.pBaseDatos = BD
    End Sub

#End Region

#Region " Metodos Publicos "

    ''' <summary>
    ''' Evita que se haga cualquier otra operación que cree un indice de paginación!
    ''' </summary>    
    ''' <remarks>NO HACE FALTA CREAR EL INDICE DE LA PAGINACION. SE HACE AUTOMÁTICAMENTE!!</remarks>
    Public Overrides Sub CrearIndiceDePaginacion()
        'AUTOMÁTICAMENTE!!
    End Sub

    ''' <summary>
    ''' Example: 45 rows at 20 per page gives 2 + 1 = 3 pages.
    ''' </summary>
    Public Overrides ReadOnly Property PageCount() As Integer
        Get
            Dim dr As Integer = Me.Count

            Return Math.Truncate(dr / Me.PageSize) + IIf(dr Mod Me.PageSize > 0, 1, 0)
        End Get
    End Property

    Public Overrides Property AbsolutePage() As Integer
        Get
            ' Stays 0 until a DataTable is loaded.
            If Me.DataTable Is Nothing Then Return 0

            Return Me.pPaginaActual
        End Get
        Set(ByVal value As Integer)
            ' Re-queries only when the page changes; setting the same page keeps the loaded rows.
            If Me.pPaginaActual <> value Then
                Me.IrAPagina(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pages start at 1. Zero or less runs the original query unpaged and counts its rows.
    ''' </summary>
    Public Sub IrAPagina(ByVal NuevaPagina As Integer)

        If NuevaPagina > 0 Then
            Me.pPaginaActual = NuevaPagina

            Dim NewSQL = OVERQUERY.Replace("[SUSTITUIRXORDERBY]", Me.pOrderBy)
            NewSQL = NewSQL.Replace("[SUSTITUIRXSQL]", Me.pOriginalSQL)

            ' A new dictionary on each call; the keys match @PageNumber and @RowspPage in
            ' OVERQUERY.
            Me.m_parameters = New Generic.Dictionary(Of String, Object)

            Paramters.Add("PageNumber", NuevaPagina)
            Paramters.Add("RowspPage", PageSize)

            Me.Open_(Me.pBaseDatos, NewSQL, Me.pTimeout, Me.pDbgTipo, Me.pInfo)

            Me.NumRowsRealesEnTotal = 0
            If Not Me.m_DataTable Is Nothing AndAlso Me.m_DataTable.Rows.Count > 0 Then
                ' The fallback Me.Count reads the 0 just assigned, so a page without rows leaves
                ' the total at 0.
                Me.NumRowsRealesEnTotal = CType(Me.CampoNumSiExiste("QUERYPAGINATION_TOTALCOUNT", Me.Count), Integer)
            End If
        Else
            Me.Open_(Me.pBaseDatos, pOriginalSQL, Me.pTimeout, Me.pDbgTipo, Me.pInfo)
            Me.NumRowsRealesEnTotal = DataTable.Rows.Count
        End If

    End Sub

#End Region

End Class
