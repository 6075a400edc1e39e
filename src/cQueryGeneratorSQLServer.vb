<Serializable()>
Public Class cQueryGeneratorSQLServer
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' SQL Server has GETDATE and needs no FROM clause.
        Return "SELECT GETDATE();"
    End Function

    ''' <summary>
    ''' SCOPE_IDENTITY gives the id of this insert, whatever other sessions insert meanwhile.
    ''' </summary>
    Public Overrides Function QueryNewId(ByVal AutonumericIdentityColumn As String) As String
        If cUtilCadena.IsNull(AutonumericIdentityColumn) Then Return String.Empty
        Return " SELECT SCOPE_IDENTITY() " & AutonumericIdentityColumn & ";"
    End Function

#End Region
#Region "****************dialecto"

    ''' <summary>
    ''' cBDSqlServer binds "@name".
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aPar As cParam) As String
        If TypeOf aPar Is cParam2Insert_Expr Then Return MyBase.Expresion(aPar)
        Return "@" & aPar.Nombre
    End Function

    ''' <summary>
    ''' The ADD_* functions take the date first and the amount second. The accents go by way of a
    ''' code page that has none.
    ''' </summary>
    Protected Overrides Function Expresion(ByVal aExp As cExpFuncion) As String
        Dim P As List(Of String) = ParametrosComoTexto(aExp)
        Select Case aExp.Funcion
            Case cExpFuncion.FGETDATE : Return "GETDATE()"
            Case cExpFuncion.FFORMATOFECHA_ACTUAL : Return "CONVERT(INT, CONVERT(VARCHAR(8), GETDATE(), 112))"
            Case cExpFuncion.FFORMATOFECHAHORA_ACTUAL : Return "CONVERT(BIGINT, CONVERT(VARCHAR(8), GETDATE(), 112) + REPLACE(CONVERT(VARCHAR(5), GETDATE(), 108), ':', ''))"
            Case cExpFuncion.FFORMATOFECHAHORASEGUNDOS_ACTUAL : Return "CONVERT(BIGINT, CONVERT(VARCHAR(8), GETDATE(), 112) + REPLACE(CONVERT(VARCHAR(8), GETDATE(), 108), ':', ''))"
            Case cExpFuncion.FGUID : Return "NEWID()"
            Case cExpFuncion.FINT_TO_CHAR : Return "CONVERT(VARCHAR(20), " & P(0) & ")"
            Case cExpFuncion.FTO_MAXCHAR : Return "CONVERT(VARCHAR(MAX), " & P(0) & ")"
            Case cExpFuncion.FTRIM : Return "LTRIM(RTRIM(" & P(0) & "))"
            Case cExpFuncion.FCHAR_TO_INT : Return "CONVERT(INT, " & P(0) & ")"
            Case cExpFuncion.FCHAR_TO_NUMERIC : Return "CONVERT(FLOAT, " & P(0) & ")"
            Case cExpFuncion.FADD_YEAR, cExpFuncion.FADD_MONTH, cExpFuncion.FADD_DAY, cExpFuncion.FADD_HOUR, cExpFuncion.FADD_MINUTE, cExpFuncion.FADD_SECOND
                Return "DATEADD(" & aExp.Funcion.Substring(4) & ", " & P(1) & ", " & P(0) & ")"
            Case cExpFuncion.FTRANSLATEACCENTMARK : Return "(CONVERT(VARCHAR(MAX), " & P(0) & ") COLLATE SQL_Latin1_General_CP1253_CI_AI)"
            Case Else : Return ExpresionFuncionEstandar(aExp, P, "+")
        End Select
    End Function

#End Region

End Class
