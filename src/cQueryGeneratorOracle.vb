<Serializable()>
Public Class cQueryGeneratorOracle
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' Oracle requires a FROM clause; DUAL has exactly one row.
        Return "SELECT SYSDATE FROM DUAL"
    End Function

#End Region
#Region "****************dialecto"

    ''' <summary>
    ''' cBDOracle binds ":name".
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aPar As cParam) As String
        If TypeOf aPar Is cParam2Insert_Expr Then Return MyBase.Expresion(aPar)
        Return ":" & aPar.Nombre
    End Function

    ''' <summary>
    ''' The row limit goes at the end as FETCH FIRST n ROWS ONLY, not after SELECT.
    ''' </summary>
    Protected Overrides Function PrepareTop() As String
        Return String.Empty
    End Function

    Public Overrides Function pStrBuild_SQL_(ByRef Build_SQL As cSelect_) As String
        Dim SQL As String = MyBase.pStrBuild_SQL_(Build_SQL)
        If Me.Top > 0 Then SQL &= " FETCH FIRST " & Me.Top.ToString & " ROWS ONLY"
        Return SQL
    End Function

    Protected Overrides Function PrepareNBColumnPart(ByVal Nombre As String) As String
        Dim NB As String = Nombre.Trim
        If NB.Contains(" ") And Not NB.StartsWith("""") Then NB = """" & NB & """"
        Return NB
    End Function

    ''' <summary>
    ''' The ADD_* functions take the date first and the amount second; Oracle adds days to a date,
    ''' so hours, minutes and seconds go as fractions of a day.
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aExp As cExpFuncion) As String
        Dim P As List(Of String) = ParametrosComoTexto(aExp)
        Select Case aExp.Funcion
            Case cExpFuncion.FGETDATE : Return "SYSDATE"
            Case cExpFuncion.FFORMATOFECHA_ACTUAL : Return "TO_NUMBER(TO_CHAR(SYSDATE, 'YYYYMMDD'))"
            Case cExpFuncion.FFORMATOFECHAHORA_ACTUAL : Return "TO_NUMBER(TO_CHAR(SYSDATE, 'YYYYMMDDHH24MI'))"
            Case cExpFuncion.FFORMATOFECHAHORASEGUNDOS_ACTUAL : Return "TO_NUMBER(TO_CHAR(SYSDATE, 'YYYYMMDDHH24MISS'))"
            Case cExpFuncion.FGUID : Return "SYS_GUID()"
            Case cExpFuncion.FISNULL : Return "NVL(" & String.Join(", ", P) & ")"
            Case cExpFuncion.FDATALENGTH : Return "LENGTHB(" & P(0) & ")"
            Case cExpFuncion.FINT_TO_CHAR, cExpFuncion.FTO_MAXCHAR : Return "TO_CHAR(" & P(0) & ")"
            Case cExpFuncion.FCHAR_TO_INT, cExpFuncion.FCHAR_TO_NUMERIC : Return "TO_NUMBER(" & P(0) & ")"
            Case cExpFuncion.FADD_YEAR : Return "ADD_MONTHS(" & P(0) & ", 12 * (" & P(1) & "))"
            Case cExpFuncion.FADD_MONTH : Return "ADD_MONTHS(" & P(0) & ", " & P(1) & ")"
            Case cExpFuncion.FADD_DAY : Return "(" & P(0) & " + (" & P(1) & "))"
            Case cExpFuncion.FADD_HOUR : Return "(" & P(0) & " + (" & P(1) & ") / 24)"
            Case cExpFuncion.FADD_MINUTE : Return "(" & P(0) & " + (" & P(1) & ") / 1440)"
            Case cExpFuncion.FADD_SECOND : Return "(" & P(0) & " + (" & P(1) & ") / 86400)"
            Case cExpFuncion.FYEAR, cExpFuncion.FMONTH, cExpFuncion.FDAY : Return "EXTRACT(" & aExp.Funcion & " FROM " & P(0) & ")"
            Case cExpFuncion.FSUBSTRING : Return "SUBSTR(" & String.Join(", ", P) & ")"
            Case cExpFuncion.FTRANSLATEACCENTMARK : Return "TRANSLATE(" & P(0) & ", " & cUtilCadena.SQL(ACENTOS) & ", " & cUtilCadena.SQL(SINACENTOS) & ")"
            Case cExpFuncion.OpMODULO : Return "MOD(" & P(0) & ", " & P(1) & ")"
            Case Else : Return ExpresionFuncionEstandar(aExp, P, "||")
        End Select
    End Function

    ''' <summary>
    ''' Oracle runs one statement per command, so the insert carries no id query and
    ''' Build_And_Execute_Insert_And_GetId reads the new id with a second one.
    ''' </summary>
    Public Overrides Function QueryNewId(ByVal AutonumericIdentityColumn As String) As String
        Return String.Empty
    End Function

    Public Overrides Function Build_And_Execute_Insert_And_GetId(ByVal AutonumericIdentityColumn As String) As String
        Build_And_Execute_Insert(AutonumericIdentityColumn).Close()
        Dim Sel As New cSelect_(MiDb, MyBase.QueryNewId(AutonumericIdentityColumn))
        Return If(Sel.EOF, String.Empty, Sel.Campo(0).ToString)
    End Function

#End Region

End Class
