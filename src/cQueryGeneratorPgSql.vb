<Serializable()>
Public Class cQueryGeneratorPgSql
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' PostgreSQL accepts SELECT without a FROM clause.
        Return "SELECT NOW();"
    End Function

#End Region
#Region "****************dialecto"

    ''' <summary>
    ''' The parameters in the order their "?" are written by the build under way, union parts
    ''' included.
    ''' </summary>
    Private pEnOrden As New List(Of cParam)

    ''' <summary>
    ''' cBDPgSQL binds the bare name, which Npgsql finds as "@name" in the text. ODBC binds in order
    ''' and marks every parameter with "?".
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aPar As cParam) As String
        If TypeOf aPar Is cParam2Insert_Expr Then Return MyBase.Expresion(aPar)
        If MiDb.TipoConexion <> enumtipoconexion.odbc Then Return "@" & aPar.Nombre
        pEnOrden.Add(aPar)
        Return "?"
    End Function

    ''' <summary>
    ''' Builds the statement and binds its parameters in the order their "?" were written; the rest
    ''' keep their order after them.
    ''' </summary>
    Private Function EnOrden(ByVal Construye As Func(Of cSelect_)) As cSelect_
        pEnOrden.Clear()
        Dim Sel As cSelect_ = Construye()
        Dim Antes As New Dictionary(Of String, Object)
        For Each E As DictionaryEntry In Sel.Paramters
            Antes.Add(CStr(E.Key), E.Value)
        Next
        Sel.Paramters.Clear()
        For Each P As cParam In pEnOrden
            If Antes.ContainsKey(P.Nombre) AndAlso Not Sel.Paramters.Contains(P.Nombre) Then Sel.Paramters.Add(P.Nombre, Antes(P.Nombre))
        Next
        For Each E In Antes
            If Not Sel.Paramters.Contains(E.Key) Then Sel.Paramters.Add(E.Key, E.Value)
        Next
        Return Sel
    End Function

    Public Overrides Function Build_SQL() As cSelect_
        Return EnOrden(Function() MyBase.Build_SQL())
    End Function

    Public Overrides Function Build_Update() As cSelect_
        Return EnOrden(Function() MyBase.Build_Update())
    End Function

    Public Overrides Function Build_Delete() As cSelect_
        Return EnOrden(Function() MyBase.Build_Delete())
    End Function

    ''' <summary>
    ''' A union part's "?" go into this query's order where the part is written.
    ''' </summary>
    Public Overrides Function Build_UNION(ByVal aQ As cQueryGen, ByRef aBuild_SQL As cSelect_) As String
        Dim Parte As cQueryGeneratorPgSql = TryCast(aQ, cQueryGeneratorPgSql)
        If Parte IsNot Nothing Then Parte.pEnOrden.Clear()
        Dim S As String = MyBase.Build_UNION(aQ, aBuild_SQL)
        If Parte IsNot Nothing Then pEnOrden.AddRange(Parte.pEnOrden)
        Return S
    End Function

    ''' <summary>
    ''' The row limit goes at the end as LIMIT n, not after SELECT.
    ''' </summary>
    Protected Overrides Function PrepareTop() As String
        Return String.Empty
    End Function

    Public Overrides Function pStrBuild_SQL_(ByRef Build_SQL As cSelect_) As String
        Dim SQL As String = MyBase.pStrBuild_SQL_(Build_SQL)
        If Me.Top > 0 Then SQL &= " LIMIT " & Me.Top.ToString
        Return SQL
    End Function

    Protected Overrides Function PrepareNBColumnPart(ByVal Nombre As String) As String
        Dim NB As String = Nombre.Trim
        If NB.Contains(" ") And Not NB.StartsWith("""") Then NB = """" & NB & """"
        Return NB
    End Function

    ''' <summary>
    ''' The ADD_* functions take the date first and the amount second.
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aExp As cExpFuncion) As String
        Dim P As List(Of String) = ParametrosComoTexto(aExp)
        Select Case aExp.Funcion
            Case cExpFuncion.FGETDATE : Return "NOW()"
            Case cExpFuncion.FFORMATOFECHA_ACTUAL : Return "CAST(TO_CHAR(NOW(), 'YYYYMMDD') AS INTEGER)"
            Case cExpFuncion.FFORMATOFECHAHORA_ACTUAL : Return "CAST(TO_CHAR(NOW(), 'YYYYMMDDHH24MI') AS BIGINT)"
            Case cExpFuncion.FFORMATOFECHAHORASEGUNDOS_ACTUAL : Return "CAST(TO_CHAR(NOW(), 'YYYYMMDDHH24MISS') AS BIGINT)"
            Case cExpFuncion.FGUID : Return "gen_random_uuid()"
            Case cExpFuncion.FISNULL : Return "COALESCE(" & String.Join(", ", P) & ")"
            Case cExpFuncion.FDATALENGTH : Return "OCTET_LENGTH(" & P(0) & ")"
            Case cExpFuncion.FINT_TO_CHAR : Return "CAST(" & P(0) & " AS VARCHAR)"
            Case cExpFuncion.FTO_MAXCHAR : Return "CAST(" & P(0) & " AS TEXT)"
            Case cExpFuncion.FCHAR_TO_INT : Return "CAST(" & P(0) & " AS INTEGER)"
            Case cExpFuncion.FCHAR_TO_NUMERIC : Return "CAST(" & P(0) & " AS NUMERIC)"
            Case cExpFuncion.FADD_YEAR, cExpFuncion.FADD_MONTH, cExpFuncion.FADD_DAY, cExpFuncion.FADD_HOUR, cExpFuncion.FADD_MINUTE, cExpFuncion.FADD_SECOND
                Return "(" & P(0) & " + (" & P(1) & ") * INTERVAL '1 " & aExp.Funcion.Substring(4).ToLower & "')"
            Case cExpFuncion.FYEAR, cExpFuncion.FMONTH, cExpFuncion.FDAY : Return "EXTRACT(" & aExp.Funcion & " FROM " & P(0) & ")"
            Case cExpFuncion.FTRANSLATEACCENTMARK : Return "TRANSLATE(" & P(0) & ", " & cUtilCadena.SQL(ACENTOS) & ", " & cUtilCadena.SQL(SINACENTOS) & ")"
            Case Else : Return ExpresionFuncionEstandar(aExp, P, "||")
        End Select
    End Function

    ''' <summary>
    ''' PostgreSQL runs the insert and hands back the new id in one statement.
    ''' </summary>
    Public Overrides Function QueryNewId(ByVal AutonumericIdentityColumn As String) As String
        If cUtilCadena.IsNull(AutonumericIdentityColumn) Then Return String.Empty
        Return " RETURNING " & AutonumericIdentityColumn
    End Function

#End Region

End Class
