''' <summary>
''' Pages in memory over rows already loaded, keeping the row index where each page starts.
''' </summary>
<Serializable()> _
Public Class cSelectPaginacionManual_
    Inherits cSelect_

#Region " Atributos privados "
    ''' <summary>
    ''' 1-based row indices of page starts, in page order; position 0 is page 1.
    ''' </summary>
    Protected pIndicePaginas As ArrayList = New ArrayList
#End Region

#Region " Atributos públicos "
    Public NumRowsRealesEnTotal As Integer = 0
    ''' <summary>
    ''' When True, only the first row per NBCampoId value counts toward totals and page sizes.
    ''' </summary>
    Public OmitirRegistrosRepetidos As Boolean = False
    Public NBCampoId As String = "id"
#End Region

#Region " Atributos protegidos "
    Protected IndicePaginacionCargado As Boolean = False
#End Region

#Region " Constructores "

    Public Sub New(ByRef BD As cbasedatos, ByVal SQL As String, ByVal OmitirRepetidos As Boolean, ByVal aCampoId As String, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir, Optional ByVal Info As String = "")
        MyBase.New(BD, SQL, TimeOut, DbgTipo, Info)
        Me.OmitirRegistrosRepetidos = OmitirRepetidos
        Me.NBCampoId = aCampoId
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Propiedades "

    Public Overloads Overrides Property PageSize() As Integer
        Get
            Return MyBase.PageSize
        End Get
        Set(ByVal Value As Integer)
            MyBase.PageSize = Value
            ' Every change of PageSize rescans all rows to rebuild the page starts.
            Me.CrearIndiceDePaginacion()
        End Set
    End Property

    ''' <summary>
    ''' Crea un array con los idices de las filas donde empieza cada página
    ''' </summary>    
    ''' <remarks>
    ''' Como el indice de las tablas va de 1 a N
    ''' En el indice de paginación el primer valor es absoluto y los siguientes relativos
    ''' </remarks>
    Public Overridable Sub CrearIndiceDePaginacion()
        Me.pIndicePaginas = New ArrayList
        Me.NumRowsRealesEnTotal = 0

        Dim dic As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection

        'Para controlar las filas con duplicados
        Dim ValorDelCampo As String = String.Empty

        ' Starting at PageSize makes the first counted row open page 1. Example: PageSize 10 and
        ' 25 rows give starts 1, 11, 21.
        Dim FilaEnPagina As Integer = MyBase.PageSize
        Dim indice As Integer = 0

        'Lo hacemos desde el primero, 
        'No se puede porque si tenemos un 0 el comportamiento de movefirst() no es correcto

        Me.MoveFirst()
        Do While Not Me.EOF
            indice += 1

            If Me.OmitirRegistrosRepetidos Then
                ' Rows without the field use an empty key, so they all count as one.
                ValorDelCampo = CampoSiExiste(Me.NBCampoId, String.Empty).ToString

                'Si no esta
                If Not dic.Contains(ValorDelCampo) Then
                    ' Collection keys compare without case, so ids that differ only in case count
                    ' once.
                    dic.Add(Nothing, ValorDelCampo)

                    'Suma 1 solo si es un registro que no existe
                    Me.NumRowsRealesEnTotal += 1

                    If MyBase.PageSize > 0 Then
                        FilaEnPagina += 1
                        If FilaEnPagina > MyBase.PageSize Then
                            FilaEnPagina = 1
                            ' Stores the table row index, so when repeats are skipped a page spans
                            ' more than PageSize rows.
                            Me.pIndicePaginas.Add(indice)
                        End If
                    End If
                End If
            Else
                ' With PageSize zero or less no start is stored, and PageCount is 0.
                If MyBase.PageSize > 0 Then
                    FilaEnPagina += 1
                    If FilaEnPagina > MyBase.PageSize Then
                        FilaEnPagina = 1
                        Me.pIndicePaginas.Add(indice)
                    End If
                End If
            End If

            Me.MoveNext()
        Loop

        dic.Clear()

        ' The loop leaves the cursor at EOF.
        Me.IndicePaginacionCargado = True
    End Sub

    Public Overloads Overrides ReadOnly Property Count() As Integer
        Get
            ' The distinct count applies only once the index has been built.
            If Me.OmitirRegistrosRepetidos And Me.IndicePaginacionCargado Then
                Return Me.NumRowsRealesEnTotal
            Else
                Return MyBase.Count
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount() As Integer
        Get
            If pIndicePaginas Is Nothing Then Return MyBase.PageCount
            Return Me.pIndicePaginas.Count()
        End Get
    End Property

    Public Overloads Overrides Property AbsolutePage() As Integer
        Get
            If Me.m_PageSize <= 0 Then Return 1

            ' Scans from the last start downward; the first start at or before the current row
            ' gives its page.
            For i As Integer = Me.pIndicePaginas.Count - 1 To 0 Step -1
                Dim indice As Integer = CType(Me.pIndicePaginas.Item(i), Integer)
                If Me.m_indice >= indice Then Return i + 1
            Next

            Return 1
        End Get
        Set(ByVal Value As Integer)
            If Me.m_DataTable Is Nothing Then Me.m_indice = 0

            If Me.m_PageSize > 0 Then
                ' A page past the end lands on the last page.
                If Value > Me.pIndicePaginas.Count Then Value = Me.pIndicePaginas.Count
                If Value <= 0 Then Me.m_indice = 1 : Exit Property

                ' Pages are 1-based and the list is 0-based.
                Me.m_indice = CType(Me.pIndicePaginas.Item(Value - 1), Integer)
            Else
                Me.m_indice = 1
            End If
        End Set
    End Property

#End Region

End Class
