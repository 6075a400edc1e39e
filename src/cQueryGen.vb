' Builds SQL text for SELECT, INSERT, UPDATE and DELETE statements from a tree of expression,
' condition, join and parameter objects, and can run those statements through the cbasedatos it
' was created with. Callers fill the public lists (Columnas, Joins, WhereCondition, GroupBy,
' Having, OrderBy, Unions, Parameters, Values) and then call Build or one of the Build_* methods.
' Each clause is rendered by dispatching every cExp on its runtime type to an overridable
' Expresion overload, and conditions pass through AddBooleanExpresion and AddCondition. Unnamed
' parameters are named P1, P2, ... from a counter that union parts share, and each builder copies
' the parameters, converted by PrepareParam, into the cSelect_ it returns. Most rendering steps
' are Overridable, so a subclass can change quoting, TOP, hints, function text and identity
' retrieval.
Imports System.Text

<Serializable()>
Public Class cQueryGen
    ''' <summary>
    ''' The database the generator was made for. It creates sub-generators, runs the built
    ''' statements and supplies the database name.
    ''' </summary>
    Protected MiDb As cbasedatos
    Sub New(ByVal aBd As cbasedatos)
        MiDb = aBd
    End Sub


    ''' <summary>
    ''' Selects which statement Build and Build_And_Execute produce.
    ''' </summary>
    Public Enum eTipoOperacion
        ToSelect_ = 1
        ToInsert_ = 2
        ToUpdate_ = 3
        ToDelete_ = 4
    End Enum

    ''' <summary>
    ''' XDefecto writes no direction keyword; PrepareOrderBy reads this from each OrderBy node.
    ''' </summary>
    Public Enum eTipoOrderBy
        XDefecto = 0
        ASC = 1
        DESC = 2
    End Enum

    ''' <summary>
    ''' PrepareJoin writes Join, and any value not listed, as a bare "JOIN ". cJoin defaults to
    ''' InnerJoin.
    ''' </summary>
    Public Enum eTipoJoin
        Join = 1
        InnerJoin = 2
        LeftJoin = 3
        RightJoin = 4
    End Enum
    ''' <summary>
    ''' AddCondition writes _Indefinido as an empty string. IsNull and IsNotNull read only the first
    ''' operand.
    ''' </summary>
    Public Enum eTipoCond
        _Indefinido = 0
        IgualQue = 1
        DistintoDe = 2
        MayorQue = 3
        MayorOIgualQue = 4
        MenorQue = 5
        MenorOIgualQue = 6
        IsNull = 7
        Like_ = 8
        InList = 9
        NotInList = 10
        IsNotNull = 11
    End Enum

    ''' <summary>
    ''' PrepareParam converts the value before binding: ValInt to Long, ValDec to Decimal, ValStr
    ''' and ValText to String. Genrico, ValBin and ValBool pass unchanged.
    ''' </summary>
    Public Enum eTipoDato
        Genrico = 0
        ValInt = 1
        ValDec = 2
        ValStr = 3
        ValText = 4
        ValBin = 5
        ValBool = 6
    End Enum
    ''' <summary>
    ''' Sets how a cBooleanExp joins its entries. AddBooleanExpresion treats NoAplica with two or
    ''' more entries as AND, and BoolNot renders only the first entry.
    ''' </summary>
    Public Enum eBooleanCond
        NoAplica = 0
        BoolNot = 1
        BoolAnd = 2
        BoolOr = 3
    End Enum

    ''' <summary>
    ''' Base node of the expression tree. A plain cExp is written as its Nombre text verbatim plus
    ''' its alias, so it can hold any raw SQL fragment; subclasses change how Expresion renders it.
    ''' TipoOrden is read only when the node sits in OrderBy.
    ''' </summary>
    Public Class cExp

        Public Nombre As String = String.Empty
        Public AliasAs As String = String.Empty
        Public TipoOrden As eTipoOrderBy = eTipoOrderBy.XDefecto
        Sub New()
        End Sub
        ''' <summary>
        ''' Stores the integer as its text, so New cExp(5) renders as the literal 5.
        ''' </summary>
        Sub New(ByVal aValue As Integer)
            Nombre = aValue.ToString()
        End Sub
        Sub New(ByVal aNombre As String)
            Nombre = aNombre
        End Sub
        Sub New(ByVal aNombre As String, ByVal aAliasAs As String)
            Nombre = aNombre
            AliasAs = aAliasAs
        End Sub

        ''' <summary>
        ''' Turns a loose value into a node. A cExp is returned as the same object, a cParam is
        ''' wrapped as a parameter reference, an Integer becomes its literal text, and anything else
        ''' becomes text through CStr.
        ''' </summary>
        Public Shared Function pObjectToExpresion(ByVal O As Object) As cExp
            Dim E As cExp
            If TypeOf O Is cExp Then
                E = DirectCast(O, cExp)
            ElseIf TypeOf O Is cParam Then
                E = New cExpParameter(DirectCast(O, cParam))
            ElseIf TypeOf O Is Integer Then
                E = New cExp(CInt(O))
            Else
                E = New cExp(CStr(O))
            End If
            Return E
        End Function

    End Class
    ''' <summary>
    ''' Renders as the SQL keyword NULL with its alias. It stands in for Nothing function arguments,
    ''' the second operand of unary conditions and null insert values.
    ''' </summary>
    Public Class cExpNull
        Inherits cExp
        Sub New()
            MyBase.New()
        End Sub


    End Class
    ''' <summary>
    ''' Estructura para poder crear Funciones
    ''' 
    ''' Promero se inici la funcion y luego se cargan los parametros en el
    '''  ParametrosDeFuncion
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cExpFuncion
        Inherits cExp

        ''' <summary>
        ''' Function names stored in Funcion. ExpresionFuncionEstandar gives special text only to
        ''' COUNT*, CASEWHEN and the Op operators; it writes any other name as Name(p1, p2, ...).
        ''' </summary>
        Public Const FGETDATE As String = "GETDATE"
        Public Const FFORMATOFECHA_ACTUAL As String = "FORMATOFECHA_ACTUAL"
        Public Const FFORMATOFECHAHORA_ACTUAL As String = "FORMATOFECHAHORA_ACTUAL"
        Public Const FFORMATOFECHAHORASEGUNDOS_ACTUAL As String = "FORMATOFECHAHORASEGUNDOS_ACTUAL"

        Public Const FGUID As String = "GUID"
        Public Const FISNULL As String = "ISNULL"
        Public Const FCASEWHEN As String = "CASEWHEN"
        Public Const FCOUNT As String = "COUNT"
        Public Const FCOUNTX As String = "COUNT*"
        Public Const FPWDCOMPARE As String = "PWDCOMPARE"

        Public Const FDATALENGTH As String = "DATALENGTH"
        Public Const FINT_TO_CHAR As String = "INT_TO_CHAR"
        Public Const FTO_MAXCHAR As String = "TO_MAXCHAR"
        Public Const FTRIM As String = "TRIM"
        Public Const FLTRIM As String = "LTRIM"
        Public Const FRTRIM As String = "RTRIM"

        Public Const FCHAR_TO_INT As String = "CHAR_TO_INT"
        Public Const FCHAR_TO_NUMERIC As String = "FCHAR_TO_NUMERIC"

        Public Const FADD_YEAR As String = "ADD_YEAR"
        Public Const FADD_MONTH As String = "ADD_MONTH"
        Public Const FADD_DAY As String = "ADD_DAY"
        Public Const FADD_HOUR As String = "ADD_HOUR"
        Public Const FADD_MINUTE As String = "ADD_MINUTE"
        Public Const FADD_SECOND As String = "ADD_SECOND"


        Public Const FMAX As String = "MAX"
        Public Const FMIN As String = "MIN"
        Public Const FSUM As String = "SUM"
        Public Const FYEAR As String = "YEAR"
        Public Const FMONTH As String = "MONTH"
        Public Const FDAY As String = "DAY"
        Public Const FLOWER As String = "LOWER"
        Public Const FUPPER As String = "UPPER"
        Public Const FREPLACE As String = "REPLACE"
        Public Const FSUBSTRING As String = "SUBSTRING"

        Public Const FTRANSLATEACCENTMARK As String = "TRANSLATEACCENTMARK"

        ''' <summary>
        ''' Operators stored in Funcion. ExpresionFuncionEstandar joins the parameters with the
        ''' operator inside parentheses, so OpSUMA over a, b, c gives (a + b + c). OpCONCAT is
        ''' replaced by the concatenation text the caller passes.
        ''' </summary>
        Public Const OpCONCAT As String = "&"
        Public Const OpSUMA As String = "+"
        Public Const OpRESTA As String = "-"
        Public Const OpMULTIPLICA As String = "*"
        Public Const OpDIVIDE As String = "/"
        Public Const OpMODULO As String = "%"

        Public Funcion As String = String.Empty
        ''' <summary>
        ''' Arguments in order. For CASEWHEN they are read as condition/value pairs, with an
        ''' optional trailing ELSE value.
        ''' </summary>
        Public ParametrosDeFuncion As New List(Of cExp)
        Sub New(ByVal aFuncion As String)
            MyBase.New()
            Funcion = aFuncion
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aExpParam As cExp)
            MyBase.New()
            Funcion = aFuncion
            ParametrosDeFuncion.Add(aExpParam)
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aExpParam As cExp, ByVal aAliasAs As String)
            Me.New(aFuncion, aExpParam)
            AliasAs = aAliasAs
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aStrExp As String)
            MyBase.New()
            Funcion = aFuncion
            ParametrosDeFuncion.Add(New cExp(aStrExp))
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aStrExp As String, ByVal aAliasAs As String)
            Me.New(aFuncion, aStrExp)
            AliasAs = aAliasAs
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aIntExp As Integer)
            MyBase.New()
            Funcion = aFuncion
            ParametrosDeFuncion.Add(New cExp(aIntExp))
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aIntExp As Integer, ByVal aAliasAs As String)
            Me.New(aFuncion, aIntExp)
            AliasAs = aAliasAs
        End Sub
        ''' <summary>
        ''' Converts each element. Nothing becomes cExpNull so the argument renders as NULL, a cExp
        ''' is added as it is, a cParam is wrapped, Integer and String values become literal text
        ''' nodes, and other values use ToString. Example: {col, Nothing, 3} yields col, NULL and 3.
        ''' </summary>
        Sub New(ByVal aFuncion As String, ByVal aListOfExp() As Object)
            Funcion = aFuncion
            For I As Integer = 0 To aListOfExp.Length - 1
                If aListOfExp(I) Is Nothing Then
                    ParametrosDeFuncion.Add(New cExpNull)
                ElseIf TypeOf aListOfExp(I) Is cExp Then
                    ParametrosDeFuncion.Add(DirectCast(aListOfExp(I), cExp))
                ElseIf TypeOf aListOfExp(I) Is cParam Then
                    ParametrosDeFuncion.Add(New cExpParameter(DirectCast(aListOfExp(I), cParam)))
                ElseIf TypeOf aListOfExp(I) Is Integer Then
                    ParametrosDeFuncion.Add(New cExp(CInt(aListOfExp(I))))
                ElseIf TypeOf aListOfExp(I) Is String Then
                    ParametrosDeFuncion.Add(New cExp(CStr(aListOfExp(I))))
                Else
                    ParametrosDeFuncion.Add(New cExp(aListOfExp(I).ToString))
                End If
            Next
        End Sub
        Sub New(ByVal aFuncion As String, ByVal aListOfExp() As Object, ByVal aAliasAs As String)
            Me.New(aFuncion, aListOfExp)
            AliasAs = aAliasAs
        End Sub
    End Class


    ''' <summary>
    ''' A group of conditions or nested groups combined by Booleancond and rendered by
    ''' AddBooleanExpresion. Because it inherits cExp, it can sit inside another group's Condiciones
    ''' or serve as a function argument.
    ''' </summary>
    Public Class cBooleanExp
        Inherits cExp

        Public Condiciones As New List(Of cExp)
        Public Booleancond As eBooleanCond = eBooleanCond.NoAplica

        Sub New()
            MyBase.new()
        End Sub
        Sub New(ByVal aCond As cCond)
            MyBase.new()
            Condiciones.Add(aCond)
        End Sub
        ''' <summary>
        ''' An array of conditions defaults to AND.
        ''' </summary>
        Sub New(ByVal aArrCond() As cCond)
            Me.new(aArrCond, eBooleanCond.BoolAnd)
        End Sub
        Sub New(ByVal aArrCond() As cCond, ByVal aBooleancond As eBooleanCond)
            MyBase.new()
            Booleancond = aBooleancond
            ' Skips Nothing entries, so an array built from optional conditions may contain gaps.
            For I As Integer = 0 To aArrCond.Length - 1
                Dim C As cCond = aArrCond(I)
                If C IsNot Nothing Then
                    Condiciones.Add(C)
                End If
            Next
        End Sub
        Sub AddCond(ByVal aCond As cCond)
            Condiciones.Add(aCond)
        End Sub
        Sub AddCond(ByVal aBexp As cBooleanExp)
            Condiciones.Add(aBexp)
        End Sub
        ''' <summary>
        ''' Parses a simple comparison text with _Str2SimpleCond; its operands become raw text
        ''' nodes.
        ''' </summary>
        Sub AddCond(ByVal aStrCond As String)
            Condiciones.Add(_Str2SimpleCond(aStrCond))
        End Sub

    End Class
    ''' <summary>
    ''' COLUMNA CON NOMBRE
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cExpCol
        Inherits cExp
        ''' <summary>
        ''' Optional qualifier. When set, Expresion writes Table.Nombre and prepares each part
        ''' separately.
        ''' </summary>
        Public Table As String = String.Empty
        Sub New()
            MyBase.New()
        End Sub

        Sub New(ByVal aNombre As String)
            MyBase.New(aNombre)
        End Sub

        Sub New(ByVal aNombre As String, ByVal aAliasAs As String)
            MyBase.New(aNombre, aAliasAs)
        End Sub
        Sub New(ByVal aNombre As String, ByVal aAliasAs As String, ByVal aTable As String)
            MyBase.New(aNombre, aAliasAs)
            Table = aTable
        End Sub
        Sub New(ByVal aNombre As String, ByVal aAliasAs As String, ByVal aTable As String, ByVal aOrderBy As eTipoOrderBy)
            Me.New(aNombre, aAliasAs, aTable)
            TipoOrden = aOrderBy
        End Sub
    End Class
    ''' <summary>
    ''' Crea una expresion para pasar un objeto/subselect a una lista de campos
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cExpSubselect
        Inherits cExp

        ''' <summary>
        ''' The inner generator. Expresion calls its Build_SQL and wraps only the resulting SQL text
        ''' in parentheses.
        ''' </summary>
        Public Query As cQueryGen
        Sub New(ByVal Q As cQueryGen)
            Me.Query = Q
        End Sub
    End Class


    ''' <summary>
    ''' Alias and sort order are stored on the function object itself, the table on the inner
    ''' column.
    ''' </summary>
    Public Class cExpColToLower
        Inherits cExpFuncion
        Sub New(ByVal aNombre As String)
            MyBase.New("LOWER", New cExpCol(aNombre))
        End Sub

        Sub New(ByVal aNombre As String, ByVal aAliasAs As String)
            MyBase.New("LOWER", New cExpCol(aNombre), aAliasAs)
        End Sub
        Sub New(ByVal aNombre As String, ByVal aAliasAs As String, ByVal aTable As String)
            MyBase.New("LOWER", New cExpCol(aNombre, String.Empty, aTable), aAliasAs)
        End Sub
        ''' <summary>
        ''' Sets TipoOrden on the outer function node, which is the node PrepareOrderBy reads.
        ''' </summary>
        Sub New(ByVal aNombre As String, ByVal aAliasAs As String, ByVal aTable As String, aOrderBy As eTipoOrderBy)
            Me.New(aNombre, aAliasAs, aTable)
            TipoOrden = aOrderBy
        End Sub

    End Class

    ''' <summary>
    ''' Para utilizat en los Where
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cCond
        Inherits cExp
        ''' <summary>
        ''' Both operands default to an empty plain cExp, so a cCond made with the parameterless
        ''' constructor renders each side as empty text.
        ''' </summary>
        Public Operador1 As New cExp
        Public Operador2 As New cExp
        Public Cond As eTipoCond

        Sub New()
        End Sub
        Sub New(Expr1 As cExp, aCond As eTipoCond, Expr2 As cExp)
            Operador1 = Expr1
            Operador2 = Expr2
            Cond = aCond
        End Sub
        ''' <summary>
        ''' Unary form for IsNull and IsNotNull. The second operand is a cExpNull rather than
        ''' Nothing, so code that reads Operador2 always gets an object.
        ''' </summary>
        Sub New(Expr1 As cExp, aCond As eTipoCond)
            Operador1 = Expr1
            Operador2 = New cExpNull
            Cond = aCond
        End Sub

        ''' <summary>
        ''' String operands go through _Str2ColExp, so "t.col" becomes a table-qualified column and
        ''' "x as y" gets an alias. A text such as 'abc' is written as column text, not as a quoted
        ''' literal.
        ''' </summary>
        Sub New(StrExpr1 As String, aCond As eTipoCond, Expr2 As cExp)
            Me.New(_Str2ColExp(StrExpr1), aCond, Expr2)
        End Sub
        Sub New(StrExpr1 As String, aCond As eTipoCond)
            Me.New(_Str2ColExp(StrExpr1), aCond)
        End Sub


        Sub New(Expr1 As cExp, aCond As eTipoCond, StrExpr2 As String)
            Me.New(Expr1, aCond, _Str2ColExp(StrExpr2))
        End Sub

        Sub New(StrExpr1 As String, aCond As eTipoCond, StrExpr2 As String)
            Me.New(_Str2ColExp(StrExpr1), aCond, _Str2ColExp(StrExpr2))
        End Sub

        '-----------------------------------------------------------
        'Con parametros 
        Sub New(ExpParam1 As cParam, aCond As eTipoCond, ExpParam2 As cParam)
            ' Both sides become parameter references, each rendered as the parameter's name.
            Me.New(New cExpParameter(ExpParam1), aCond, New cExpParameter(ExpParam2))
        End Sub

        Sub New(StrExpr1 As String, aCond As eTipoCond, ExpParam2 As cParam)
            Me.New(_Str2ColExp(StrExpr1), aCond, New cExpParameter(ExpParam2))
        End Sub
        Sub New(ExpParam1 As cParam, aCond As eTipoCond, StrExpr2 As String)
            Me.New(New cExpParameter(ExpParam1), aCond, _Str2ColExp(StrExpr2))
        End Sub
        Sub New(ExpParam1 As cParam, aCond As eTipoCond)
            Me.New(New cExpParameter(ExpParam1), aCond)
        End Sub

        Sub New(Expr1 As cExp, aCond As eTipoCond, ExpParam2 As cParam)
            Me.New(Expr1, aCond, New cExpParameter(ExpParam2))
        End Sub
        Sub New(ExpParam1 As cParam, aCond As eTipoCond, Expr2 As cExp)
            Me.New(New cExpParameter(ExpParam1), aCond, Expr2)
        End Sub

        Sub New(Expr As String)
        End Sub

    End Class
    ''' <summary>
    ''' A named bind value. Nombre is written into the SQL text and is the key in the cSelect_
    ''' parameter collection; pNameAllParams or pAddParameter fills in an empty name.
    ''' </summary>
    Public Class cParam
        Public Nombre As String = String.Empty
        Public pValue As Object = Nothing
        ''' <summary>
        ''' Reads Nothing as DBNull.Value, so PrepareParam sees DBNull for an unset value, while
        ''' pValue still holds Nothing.
        ''' </summary>
        Public Property Value As Object
            Get
                If pValue Is Nothing Then
                    Return DBNull.Value
                Else
                    Return pValue
                End If
            End Get
            Set(ByVal value As Object)
                pValue = value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to Genrico, so PrepareParam binds the value unchanged.
        ''' </summary>
        Public TipoDato As eTipoDato
        Sub New()

        End Sub



        ''' <summary>
        ''' Stores a Nothing name as empty, because SHBuscaParam calls ToUpper on every Parameters
        ''' name without a null check.
        ''' </summary>
        Sub New(ByVal aNombre As String)
            If aNombre Is Nothing Then
                aNombre = String.Empty
            End If
            Nombre = aNombre
        End Sub
        Sub New(ByVal aNombre As String, ByVal aValue As Object)
            Me.New(aNombre)
            Value = aValue
        End Sub
        Sub New(ByVal aNombre As String, ByVal aValue As Object, ByVal aTipo As eTipoDato)
            Me.New(aNombre, aValue)
            TipoDato = aTipo
        End Sub
    End Class

    ''' <summary>
    ''' Este objeto representa una expresion 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cExpParameter
        Inherits cExp
        Public Param As cParam

        ''' <summary>
        ''' Copies the parameter's current name into Nombre, but rendering reads Param.Nombre
        ''' through Expresion(cParam). A name that pNameAllParams assigns later therefore still
        ''' appears in the SQL.
        ''' </summary>
        Sub New(ByVal P As cParam)
            MyBase.New()
            Param = P
            Nombre = P.Nombre

        End Sub

    End Class

    ''' <summary>
    ''' One JOIN clause. The source is a table name or, when Table is empty, a subselect; the ON
    ''' part is the OnCondition group and is left out when that group is empty.
    ''' </summary>
    Public Class cJoin
        Public AliasAs As String = String.Empty
        Public Table As String = String.Empty
        Public SubSelectAsTable As cExpSubselect = Nothing
        Public OnCondition As New cBooleanExp
        Public TipoJoin As eTipoJoin = eTipoJoin.InnerJoin
        Sub New()
        End Sub

        Sub New(ByVal aAliasAs As String, ByVal aTable As String, ByVal aTipoJoin As eTipoJoin)
            AliasAs = aAliasAs
            Table = aTable
            TipoJoin = aTipoJoin
        End Sub
        Sub New(ByVal aAliasAs As String, ByVal aTable As String, ByVal aTipoJoin As eTipoJoin, ByVal aCond As cCond)
            Me.new(aAliasAs, aTable, aTipoJoin)
            If aCond IsNot Nothing Then
                OnCondition.Condiciones.Add(aCond)
            End If
        End Sub


        ''' <summary>
        ''' Skips Nothing elements and sets the group to AND once two or more conditions remain.
        ''' </summary>
        Sub New(ByVal aAliasAs As String, ByVal aTable As String, ByVal aTipoJoin As eTipoJoin, ByVal aArrCond() As cCond)
            Me.new(aAliasAs, aTable, aTipoJoin)
            If aArrCond IsNot Nothing Then
                For I As Integer = 0 To aArrCond.Length - 1
                    If aArrCond(I) IsNot Nothing Then
                        OnCondition.Condiciones.Add(aArrCond(I))
                    End If
                Next
            End If
            If OnCondition.Condiciones.Count > 1 Then
                OnCondition.Booleancond = eBooleanCond.BoolAnd
            End If
        End Sub

        ''' <summary>
        ''' Applies the given combinator only when at least two conditions remain; with zero or one
        ''' the group stays NoAplica.
        ''' </summary>
        Sub New(ByVal aAliasAs As String, ByVal aTable As String, ByVal aTipoJoin As eTipoJoin, ByVal aArrCond() As cCond, ByVal aBoolCon As eBooleanCond)
            Me.new(aAliasAs, aTable, aTipoJoin, aArrCond)
            If OnCondition.Condiciones.Count > 1 Then
                OnCondition.Booleancond = aBoolCon
            End If
        End Sub

    End Class

    Public TipoOperacion As eTipoOperacion = eTipoOperacion.ToSelect_
    Public Table As String = String.Empty
    ''' <summary>
    ''' Used as the FROM source only when Table is empty.
    ''' </summary>
    Public SubSelectAsTable As cExpSubselect = Nothing
    Public AliasAs As String = String.Empty
    ''' <summary>
    ''' Passed unchanged to cSelect_.Open_ and MiDb.EjecutarComando.
    ''' </summary>
    Public TimeOut As Integer = -1
    Public DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir
    Public DbgInfo As String = String.Empty
    ''' <summary>
    ''' TOP is written only for values above zero, so the default -1 and 0 both mean no limit.
    ''' </summary>
    Public Top As Integer = -1
    ''' <summary>
    ''' An empty list renders as "*" through PrepareAsterisk.
    ''' </summary>
    Public Columnas As New List(Of cExp)
    Public Joins As New List(Of cJoin)
    Public WhereCondition As New cBooleanExp
    Public OrderBy As New List(Of cExp)
    Public GroupBy As New List(Of cExp)
    Public Having As New cBooleanExp
    Public Parameters As New List(Of cParam)
    ''' <summary>
    ''' Column/value pairs for INSERT and UPDATE. A cParam2Insert_Expr entry carries SQL expression
    ''' text instead of a bind value.
    ''' </summary>
    Public Values As New List(Of cParam2Insert)

    Public Distinct As Boolean = False

    ''' <summary>
    ''' Each union part is written after HAVING and before ORDER BY and joined by UNION, so the
    ''' ORDER BY applies to the combined result.
    ''' </summary>
    Public Unions As New List(Of cQueryGen)

    ''' <summary>
    ''' Gets the subquery generator from MiDb rather than creating this class directly.
    ''' </summary>
    Public Overridable Function NewSubQueryGenerator() As cQueryGen
        Return MiDb.NewQueryGenerator
    End Function


    Public Function AddJoin(ByVal aJoin As cJoin) As cJoin
        Joins.Add(aJoin)
        Return aJoin
    End Function
    ''' <summary>
    ''' Gives every unnamed entry in Parameters and Values a fresh name before any SQL is written,
    ''' because parameter references write Nombre directly. NewParamName skips names that are
    ''' already in use.
    ''' </summary>
    Protected Sub pNameAllParams()
        For Each Param As cParam In Parameters
            If cUtilCadena.IsNull(Param.Nombre) Then
                Param.Nombre = NewParamName()
            End If
        Next
        For Each p As cParam2Insert In Values
            If cUtilCadena.IsNull(p.Nombre) Then
                p.Nombre = NewParamName()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Default property: q("name") finds a parameter by name, ignoring case and surrounding blanks.
    ''' It searches Parameters before Values and returns Nothing when the name is absent.
    ''' NewParamName uses it to test whether a name is taken.
    ''' </summary>
    Default Public ReadOnly Property BuscaParam(ByVal aN As String) As cParam
        Get
            Return SHBuscaParam(aN, Parameters, Values)
        End Get
    End Property

    Public Function AddColumna(ByVal aCol As cExp) As cExp
        Columnas.Add(aCol)
        Return aCol
    End Function

    ''' <summary>
    ''' Splits a comma list into column expressions; an empty input or "*" gives an empty list,
    ''' which the SELECT builder writes as "*". Example: "a.id, b.name as n" gives column id of
    ''' table a, then column name of table b with alias n.
    ''' </summary>
    Public Shared Function _Str2ListOfColumns(ByVal StrLista As String) As List(Of cExp)
        Dim L As New List(Of cExp)
        If cUtilCadena.IsNull(StrLista) Then
            Return L
        ElseIf StrLista.Trim = "*" Then
            Return L
        Else
            If StrLista Is Nothing Then StrLista = String.Empty
            Dim C() As String = StrLista.Split(","c)
            For I As Integer = 0 To C.Length - 1
                L.Add(_Str2ColExp(C(I)))
            Next
            Return L
        End If
    End Function


    ''' <summary>
    ''' Parses "name", "name as alias" (AS in any case) and "table.name". A plain name stays a cExp
    ''' and is written verbatim; a dotted name becomes a cExpCol, so its table and column parts are
    ''' quoted separately.
    ''' </summary>
    Public Shared Function _Str2ColExp(ByVal strCol As String) As cExp
        Dim OneCol As New cExp
        OneCol.Nombre = strCol
        If strCol.ToLower.Contains(" as ") Then
            strCol = Replace(strCol, " AS ", " as ", 1, -1, CompareMethod.Text)
            Dim A As String() = strCol.Split(New String() {" as "}, StringSplitOptions.RemoveEmptyEntries)
            OneCol.Nombre = A(0).Trim
            OneCol.AliasAs = A(1).Trim
        End If
        If OneCol.Nombre.Contains(".") Then
            Dim A2 As String() = OneCol.Nombre.Split("."c)
            Dim OneCol2 As New cExpCol
            OneCol2.Table = A2(0)
            OneCol2.Nombre = A2(1)
            OneCol2.AliasAs = OneCol.AliasAs
            Return OneCol2
        Else
            Return OneCol
        End If
    End Function

    Public Function AddColumna(ByVal aCol As String) As cExp
        Return AddColumna(_Str2ColExp(aCol))
    End Function

    ''' <summary>
    ''' The last number NewParamName used. Build_UNION passes it to each union part and reads it
    ''' back, so generated names stay distinct across the whole statement.
    ''' </summary>
    Public ParameterCont As Integer = 0
    ''' <summary>
    ''' Read by the parameterless Build_And_Execute_Insert to decide whether a query for the new id
    ''' is appended.
    ''' </summary>
    Public AutonumericIdentityColumn As String = String.Empty

    Public Function AddParam(ByVal aParam As cParam) As cParam
        Parameters.Add(aParam)
        Return aParam
    End Function


    ''' <summary>
    ''' Same as the AddParam overloads with the same arguments.
    ''' </summary>
    Public Function CrearYAniadirParametro(ByVal aNombre As String) As cParam
        Return AddParam(New cParam(aNombre))
    End Function

    Public Function CrearYAniadirParametro(ByVal aNombre As String, ByVal aValue As Object) As cParam
        Return AddParam(New cParam(aNombre, aValue))
    End Function

    Public Function CrearYAniadirParametro(ByVal aNombre As String, ByVal aValue As Object, aTipo As eTipoDato) As cParam
        Return AddParam(New cParam(aNombre, aValue, aTipo))
    End Function

    Public Function AddParam(ByVal aNombre As String) As cParam
        Return AddParam(New cParam(aNombre))
    End Function

    Public Function AddParam(ByVal aNombre As String, ByVal aValue As Object) As cParam
        Return AddParam(New cParam(aNombre, aValue))
    End Function


    Public Function AddParam(ByVal aNombre As String, ByVal aValue As Object, ByVal aTipo As eTipoDato) As cParam
        Return AddParam(New cParam(aNombre, aValue, aTipo))
    End Function

    ''' <summary>
    ''' Adds a bound column value for INSERT or UPDATE. An empty name is filled in at build time.
    ''' </summary>
    Public Function AddValue(ByVal aNombre As String, ByVal aValue As Object, ByVal aTipo As eTipoDato, ByVal aColumn As String) As cParam2Insert
        Dim MCP As New cParam2Insert(aNombre, aValue, aTipo, aColumn)
        Values.Add(MCP)
        Return MCP
    End Function

    ''' <summary>
    ''' Adds a column whose value is written as SQL expression text, such as a cExpFuncion or a
    ''' cExpNull, with no bind value.
    ''' </summary>
    Public Function AddValue_Expr(ByVal aNombre As String, ByVal aExp As cExp, ByVal aTipo As eTipoDato, ByVal aColumn As String) As cParam2Insert_Expr
        Dim MCP As New cParam2Insert_Expr(aNombre, aExp, aTipo, aColumn)
        Values.Add(MCP)
        Return MCP
    End Function
    ''' <summary>
    ''' Uses the column name as the entry's Nombre too, so BuscaParam can find the entry by its
    ''' column.
    ''' </summary>
    Public Function AddValue_Expr(ByVal aExp As cExp, ByVal aColumn As String) As cParam2Insert_Expr
        Dim MCP As New cParam2Insert_Expr(aExp, aColumn)
        Values.Add(MCP)
        Return MCP
    End Function


    ''' <summary>
    ''' Runs the query text from pNow through a cSelect_ on MiDb and reads the first field as a
    ''' date. The base pNow gives an empty query text.
    ''' </summary>
    Public Overridable Function Now() As Date
        Dim S As cSelect_ = New cSelect_(MiDb, pNow())
        Return CDate(S.Campo(0))
    End Function

    Protected Overridable Function pNow() As String
        Return String.Empty
    End Function
    Public Overridable Function GetTimeZoneName() As String
        Return cTimeZoneInfo.LocalTimeZoneId()
    End Function
    Public Overridable Function NewGUID() As String
        Return Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' The name of the connection's database. cbasedatos.BDName asks here, so this must not ask it
    ''' back.
    ''' </summary>
    Public Overridable Function BDName() As String
        Return MiDb.DataBaseName
    End Function

    ''' <summary>
    ''' Trims the name and wraps it in square brackets when it contains a space and does not already
    ''' start with one. Example: " Fecha alta " becomes [Fecha alta], while "Nombre" stays as it is.
    ''' </summary>
    Protected Overridable Function PrepareNBColumnPart(ByVal Nombre As String) As String
        Dim NB As String = Nombre.Trim
        If NB.Contains(" ") And Not NB.StartsWith("[") Then
            NB = "[" + NB + "]"
        End If
        Return NB
    End Function
    ''' <summary>
    ''' Table and alias names use the same rule by default, and each can be overridden separately.
    ''' </summary>
    Protected Overridable Function PrepareNBTablePart(ByVal Nombre As String) As String
        Return PrepareNBColumnPart(Nombre)
    End Function
    Protected Overridable Function PrepareNBAliasPart(ByVal Nombre As String) As String
        Return PrepareNBColumnPart(Nombre)
    End Function

    ''' <summary>
    ''' Appends the alias after a space, without the AS keyword. Example: ("t.col ", "x y") gives
    ''' "t.col [x y]". An empty alias returns the column part untrimmed.
    ''' </summary>
    Public Overridable Function AddAlias(ByVal ParteColumna As String, ByVal NBAlias As String) As String
        If cUtilCadena.IsNull(NBAlias) Then
            Return ParteColumna
        Else
            Return ParteColumna.Trim + " " + PrepareNBAliasPart(NBAlias)
        End If
    End Function

    ''' <summary>
    ''' Text written after each FROM table and each joined table; empty here.
    ''' </summary>
    Public Overridable Function AddWithNoLock() As String
        Return String.Empty
    End Function



    ''' <summary>
    ''' Central dispatcher. Callers hold nodes typed as cExp, and VB picks overloads by static type,
    ''' so the runtime type is tested here. cExpColToLower falls into the cExpFuncion branch, and
    ''' only that branch adds the alias here, because the other overloads add their own. Any other
    ''' node, including cCond and cBooleanExp, goes to the last branch, which writes Nombre
    ''' verbatim.
    ''' </summary>
    Protected Overridable Function Expresion(ByVal aExp As cExp) As String
        If TypeOf aExp Is cExpCol Then
            Return Expresion(DirectCast(aExp, cExpCol))
        ElseIf TypeOf aExp Is cExpParameter Then
            Return Expresion(DirectCast(aExp, cExpParameter))
        ElseIf TypeOf aExp Is cExpFuncion Then
            Return AddAlias(Expresion(DirectCast(aExp, cExpFuncion)), aExp.AliasAs)
        ElseIf TypeOf aExp Is cExpSubselect Then
            Return Expresion(DirectCast(aExp, cExpSubselect))
        ElseIf TypeOf aExp Is cExpNull Then
            Return Expresion(DirectCast(aExp, cExpNull))
        Else
            Return AddAlias(aExp.Nombre, aExp.AliasAs)
        End If
    End Function

    Protected Overridable Function Expresion(ByVal aExp As cExpNull) As String
        Return AddAlias("NULL", aExp.AliasAs)
    End Function
    ''' <summary>
    ''' The base version writes only Nombre, which none of the function constructors set; Funcion
    ''' and ParametrosDeFuncion are not read here.
    ''' </summary>
    Protected Overridable Function Expresion(ByVal aExp As cExpFuncion) As String
        Return aExp.Nombre
    End Function

    ''' <summary>
    ''' The accented vowels and their plain letters, position by position, for TRANSLATEACCENTMARK.
    ''' </summary>
    Protected Const ACENTOS As String = "áàäâéèëêíìïîóòöôúùüûÁÀÄÂÉÈËÊÍÌÏÎÓÒÖÔÚÙÜÛ"
    ''' <summary>
    ''' Both strings hold 40 characters. A letter added to one needs its counterpart at the same
    ''' index in the other.
    ''' </summary>
    Protected Const SINACENTOS As String = "aaaaeeeeiiiioooouuuuAAAAEEEEIIIIOOOOUUUU"

    ''' <summary>
    ''' The standard SQL the dialects share for a function: COUNT(*), CASE with pairs of condition
    ''' and value and an ELSE value when the count is odd, an operator between its operands (with
    ''' OpConcat for OpCONCAT), and otherwise Funcion(p1, p2, ...). Operands that are conditions are
    ''' rendered as conditions.
    ''' </summary>
    Protected Function ExpresionFuncionEstandar(ByVal aExp As cExpFuncion, ByVal P As List(Of String), ByVal OpConcat As String) As String
        Select Case aExp.Funcion
            Case cExpFuncion.FCOUNTX
                Return "COUNT(*)"
            Case cExpFuncion.FCASEWHEN
                Dim S As String = "CASE"
                ' Reads pairs of condition and value. Example: P = {c1, v1, c2, v2, e} gives "CASE
                ' WHEN c1 THEN v1 WHEN c2 THEN v2 ELSE e END". With one element, the loop runs
                ' zero times and only the ELSE part is written.
                For I As Integer = 0 To P.Count - 2 Step 2
                    S &= " WHEN " & P(I) & " THEN " & P(I + 1)
                Next
                If P.Count Mod 2 = 1 Then S &= " ELSE " & P(P.Count - 1)
                Return S & " END"
            Case cExpFuncion.OpCONCAT
                ' Example: with OpConcat "||" and parameters a, b, this gives (a || b).
                Return "(" & String.Join(" " & OpConcat & " ", P) & ")"
            Case cExpFuncion.OpSUMA, cExpFuncion.OpRESTA, cExpFuncion.OpMULTIPLICA, cExpFuncion.OpDIVIDE, cExpFuncion.OpMODULO
                Return "(" & String.Join(" " & aExp.Funcion & " ", P) & ")"
            Case Else
                ' Example: SUBSTRING over col, 1, 3 gives "SUBSTRING(col, 1, 3)", and a function
                ' with no parameters gives "GETDATE()".
                Return aExp.Funcion & "(" & String.Join(", ", P) & ")"
        End Select
    End Function

    ''' <summary>
    ''' A function's parameters as SQL text, for ExpresionFuncionEstandar and the dialects.
    ''' </summary>
    Protected Function ParametrosComoTexto(ByVal aExp As cExpFuncion) As List(Of String)
        ' Sends each argument through AddBooleanExpresion rather than Expresion, so a cCond or
        ' cBooleanExp argument renders as a condition and any other node continues on to
        ' Expresion.
        Dim P As New List(Of String)
        For Each E As cExp In aExp.ParametrosDeFuncion
            P.Add(AddBooleanExpresion(E))
        Next
        Return P
    End Function

    ''' <summary>
    ''' Example: Table "Mi tabla", Nombre "id" and alias "x" give "[Mi tabla].id x".
    ''' </summary>
    Protected Overridable Function Expresion(ByVal aExp As cExpCol) As String
        Dim C As String
        If cUtilCadena.IsNull(aExp.Table) Then
            C = PrepareNBColumnPart(aExp.Nombre)
        Else
            C = PrepareNBTablePart(aExp.Table) + "." + PrepareNBColumnPart(aExp.Nombre)
        End If
        C = AddAlias(C, aExp.AliasAs)
        Return C
    End Function

    ''' <summary>
    ''' Public access to the dispatcher for callers outside the class.
    ''' </summary>
    Overridable Function ColumnExpresion(ByVal aExp As cExp) As String
        Return Expresion(aExp)
    End Function

    Protected Overridable Function Expresion(ByVal aExp As cExpParameter) As String
        Return AddAlias(Expresion(aExp.Param), aExp.AliasAs)
    End Function

    ''' <summary>
    ''' Builds the inner query completely, with its own parameter naming and a new cSelect_, and
    ''' inlines its SQL text in parentheses with this node's alias.
    ''' </summary>
    Protected Overridable Function Expresion(ByVal aExp As cExpSubselect) As String
        Dim Sel As cSelect_ = aExp.Query.Build_SQL
        Return AddAlias("(" + Sel.Query + ")", aExp.AliasAs)
    End Function

    ''' <summary>
    ''' A parameter is written as its Nombre exactly, with no prefix added here. An insert value
    ''' that carries an expression is written as that expression instead.
    ''' </summary>
    Protected Overridable Function Expresion(ByVal aPar As cParam) As String
        If TypeOf aPar Is cParam2Insert_Expr Then
            Return Expresion(DirectCast(aPar, cParam2Insert_Expr))
        Else
            Return aPar.Nombre
        End If

    End Function

    Protected Overridable Function Expresion(ByVal aParEx As cParam2Insert_Expr) As String
        Return Expresion(aParEx.ExpToInsert)
    End Function

    ''' <summary>
    ''' Wraps a bare name as a cExpCol so it gets column quoting. The name is not parsed for a dot,
    ''' so "t.c" is treated as a single name.
    ''' </summary>
    Public Overridable Function ColumnExpresion(ByVal aNbColumn As String) As String
        Return Expresion(New cExpCol(aNbColumn))
    End Function

    Public Overridable Function ColumnExpresion(ByVal aNbColumn As String, ByVal aAliasAs As String) As String
        Return Expresion(New cExpCol(aNbColumn, aAliasAs))
    End Function

    Public Overridable Function ColumnExpresion(ByVal aNbColumn As String, ByVal aAliasAs As String, ByVal aTablName As String) As String
        Return Expresion(New cExpCol(aNbColumn, aAliasAs, aTablName))
    End Function

    ''' <summary>
    ''' Writes the join keyword, the source with its alias (adding the AddWithNoLock text only for
    ''' table sources), then ON and the condition group. Example: a LeftJoin of table Lineas with
    ''' alias l and one condition l.id = c.id gives "LEFT JOIN Lineas l ON  (l.id = c.id) ".
    ''' </summary>
    Public Overridable Function PrepareJoin(ByVal aJoin As cJoin)
        Dim SQL = String.Empty
        Select Case aJoin.TipoJoin
            Case eTipoJoin.LeftJoin
                SQL = "LEFT JOIN "
            Case eTipoJoin.RightJoin
                SQL = "RIGHT JOIN "
            Case eTipoJoin.InnerJoin
                SQL = "INNER JOIN "
            Case Else
                SQL = "JOIN "
        End Select

        ' The subselect is used only when Table is empty; a Table that is set takes priority.
        If aJoin.SubSelectAsTable IsNot Nothing And cUtilCadena.IsNull(aJoin.Table) Then
            SQL += AddAlias(Expresion(aJoin.SubSelectAsTable), aJoin.AliasAs)
        Else
            SQL += AddAlias(PrepareNBTablePart(aJoin.Table), aJoin.AliasAs) + AddWithNoLock()
        End If

        If aJoin.OnCondition.Condiciones.Count > 0 Then
            SQL += " ON " + AddBooleanExpresion(aJoin.OnCondition)
        End If
        Return SQL
    End Function

    ''' <summary>
    ''' XDefecto adds no direction, leaving the engine's default order. An alias belongs to the
    ''' select list, so it is left out here.
    ''' </summary>
    Public Overridable Function PrepareOrderBy(ByVal aOrder As cExp)
        ' Removes the alias for rendering and then restores it, because the same node may also sit
        ' in Columnas and must keep its alias there.
        Dim AliasAs As String = aOrder.AliasAs
        aOrder.AliasAs = String.Empty
        Dim sql = Expresion(aOrder)
        aOrder.AliasAs = AliasAs
        ' Example: a cExpCol "fecha" with DESC gives "fecha DESC ".
        Select Case aOrder.TipoOrden
            Case eTipoOrderBy.ASC
                sql += " ASC "
            Case eTipoOrderBy.DESC
                sql += " DESC "
            Case Else
                Return sql
        End Select
        Return sql

    End Function

    ''' <summary>
    ''' Recursive. Every entry goes through the cExp overload, which sends nested groups back here
    ''' and cCond to AddCondition. Each entry is wrapped in parentheses, so precedence follows the
    ''' tree. Example: AND of a = 1 and an OR group of b = 2 and c = 3 gives " (a = 1)  AND  ( (b =
    ''' 2)  OR  (c = 3) ) ".
    ''' </summary>
    Public Overridable Function AddBooleanExpresion(ByVal aCond As cBooleanExp) As String
        Dim S As String = String.Empty

        ' Writes BoolAnd back into the group, so a NoAplica group with two or more entries stays
        ' AND after its first rendering.
        If aCond.Booleancond = eBooleanCond.NoAplica And aCond.Condiciones.Count >= 2 Then
            aCond.Booleancond = eBooleanCond.BoolAnd
        End If

        Select Case aCond.Booleancond
            Case eBooleanCond.BoolAnd
                Dim SA As String = String.Empty
                For Each C As cExp In aCond.Condiciones
                    S += SA + " (" + AddBooleanExpresion(C) + ") "
                    SA = " AND "
                Next
            Case eBooleanCond.BoolOr
                Dim SA As String = String.Empty
                For Each C As cExp In aCond.Condiciones
                    S += SA + " (" + AddBooleanExpresion(C) + ") "
                    SA = " OR "
                Next
            Case eBooleanCond.BoolNot
                ' Negates only the first entry; any further entries are not rendered.
                If aCond.Condiciones.Count > 0 Then
                    S += " NOT (" + AddBooleanExpresion(aCond.Condiciones(0)) + ") "
                End If
            ' With NoAplica and at most one entry, that entry is rendered alone, as a condition
            ' or as a nested group.
            Case Else
                If aCond.Condiciones.Count > 0 Then
                    S = " (" + AddBooleanExpresion(aCond.Condiciones(0)) + ") "
                End If
        End Select
        Return S

    End Function


    ''' <summary>
    ''' Routes groups and conditions to their own renderers; any other node is written as a plain
    ''' expression.
    ''' </summary>
    Public Overridable Function AddBooleanExpresion(ByVal aCond As cExp) As String
        Dim S As String
        If TypeOf aCond Is cBooleanExp Then
            S = AddBooleanExpresion(DirectCast(aCond, cBooleanExp))
        ElseIf TypeOf aCond Is cCond Then
            S = AddCondition(DirectCast(aCond, cCond))
        Else
            S = Expresion(aCond)
        End If
        Return S
    End Function

    ''' <summary>
    ''' Operands are written through Expresion, so an alias on an operand is written too. For InList
    ''' and NotInList, the second operand's text goes inside IN ( ... ): a cExp "1,2,3" gives "x IN
    ''' ( 1,2,3)", and a cExpSubselect gives its query in double parentheses. An unlisted Cond gives
    ''' an empty string.
    ''' </summary>
    Overridable Function AddCondition(ByVal aCond As cCond) As String
        Select Case aCond.Cond
            Case eTipoCond.IgualQue
                Return Expresion(aCond.Operador1) + " = " + Expresion(aCond.Operador2)
            Case eTipoCond.DistintoDe
                Return Expresion(aCond.Operador1) + " <> " + Expresion(aCond.Operador2)
            Case eTipoCond.MayorQue
                Return Expresion(aCond.Operador1) + " > " + Expresion(aCond.Operador2)
            Case eTipoCond.MayorOIgualQue
                Return Expresion(aCond.Operador1) + " >= " + Expresion(aCond.Operador2)
            Case eTipoCond.MenorQue
                Return Expresion(aCond.Operador1) + " < " + Expresion(aCond.Operador2)
            Case eTipoCond.MenorOIgualQue
                Return Expresion(aCond.Operador1) + " <= " + Expresion(aCond.Operador2)
            Case eTipoCond.Like_
                Return Expresion(aCond.Operador1) + " LIKE " + Expresion(aCond.Operador2)
            Case eTipoCond.IsNull
                Return Expresion(aCond.Operador1) + " IS NULL "
            Case eTipoCond.IsNotNull
                Return Expresion(aCond.Operador1) + " IS NOT NULL "
            Case eTipoCond.InList

                Return Expresion(aCond.Operador1) + " IN ( " + Expresion(aCond.Operador2) + ")"
            Case eTipoCond.NotInList

                Return Expresion(aCond.Operador1) + " NOT IN ( " + Expresion(aCond.Operador2) + ")"
            Case Else
                Return String.Empty
        End Select
    End Function
    Public Overridable Function DeclareParameter(ByVal P As cParam) As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' Example: Top 10 gives "TOP 10 ".
    ''' </summary>
    Protected Overridable Function PrepareTop() As String
        Return "TOP " + Top.ToString + " "
    End Function
    ''' <summary>
    ''' Text written for select-all. It receives 0 when the column list is empty, or the total
    ''' column count when one column renders as "*"; the base version ignores the count.
    ''' </summary>
    Protected Overridable Function PrepareAsterisk(ByVal NumOfColumns) As String
        Return "* "
    End Function
    ''' <summary>
    ''' The union part is rendered by its own generator but writes its parameters into the shared
    ''' cSelect_. Its unnamed parameters are numbered on from this query's, so no automatic name
    ''' repeats.
    ''' </summary>
    Public Overridable Function Build_UNION(ByVal aQ As cQueryGen, ByRef aBuild_SQL As cSelect_) As String
        Dim S As String
        aQ.ParameterCont = Me.ParameterCont
        S = aQ.pStrBuild_SQL_(aBuild_SQL)
        ' Reading the counter back stops a second union part, or this query's later names, from
        ' reusing the names the first part generated.
        Me.ParameterCont = aQ.ParameterCont
        Return S
    End Function
    ''' <summary>
    ''' Creates the result object first, because pStrBuild_SQL_ adds parameters to it while
    ''' rendering, including those of the union parts.
    ''' </summary>
    Public Overridable Function Build_SQL() As cSelect_
        Dim oSel As New cSelect_
        oSel.Query = pStrBuild_SQL_(oSel)

        Return oSel

    End Function

    ''' <summary>
    ''' Writes the clauses in a fixed order: SELECT, DISTINCT, TOP, columns, FROM (subselect or
    ''' table), joins, WHERE, GROUP BY, HAVING, union parts and ORDER BY. It then copies this
    ''' query's parameters into Build_SQL.
    ''' </summary>
    Public Overridable Function pStrBuild_SQL_(ByRef Build_SQL As cSelect_) As String
        Dim SQL As New StringBuilder
        Dim SA As String = String.Empty
        ' Names are assigned before rendering, because parameter references write Nombre directly.
        pNameAllParams()
        SQL.Append("SELECT ")
        If Distinct Then SQL.Append("DISTINCT ")
        If Me.Top > 0 Then
            SQL.Append(PrepareTop)
        End If
        If Me.Columnas Is Nothing OrElse Me.Columnas.Count <= 0 Then
            SQL.Append(PrepareAsterisk(0))
        Else
            For Each Col In Me.Columnas
                Dim Strexpr = Expresion(Col)
                ' A column written as "*" is replaced through PrepareAsterisk with the total
                ' column count; for example, Columnas {"*", "x"} passes 2.
                If Strexpr.Trim = "*" Then
                    Strexpr = PrepareAsterisk(Me.Columnas.Count)
                End If
                SQL.Append(SA + Strexpr + " ")
                SA = ","
            Next
        End If
        ' The subselect form needs an empty Table. Its alias is written as it is, without
        ' PrepareNBAliasPart.
        If SubSelectAsTable IsNot Nothing And cUtilCadena.IsNull(Table) Then
            SQL.AppendLine("FROM ")
            SQL.Append("(")
            SQL.Append(Expresion(SubSelectAsTable))
            SQL.Append(") " & IIf(cUtilCadena.IsNull(AliasAs), String.Empty, AliasAs + " "))
        Else
            Dim TablePart As String = AddAlias(PrepareNBTablePart(Table), AliasAs)
            ' When Table, alias and subselect are all empty, the FROM clause is left out entirely,
            ' as for "SELECT 1".
            If cUtilCadena.IsNotNull(TablePart) Then
                SQL.AppendLine("FROM ")

                SQL.AppendLine(TablePart + " ")
                SQL.AppendLine(AddWithNoLock())
            End If
        End If
        For Each J In Joins
            SQL.AppendLine(PrepareJoin(J))
        Next

        If WhereCondition IsNot Nothing AndAlso WhereCondition.Condiciones.Count > 0 Then
            ' Where
            SQL.Append(" WHERE ")
            SQL.AppendLine(AddBooleanExpresion(WhereCondition))
        End If

        ' GROUP BY is written before the first entry only, and later entries get a comma. Unlike
        ' ORDER BY, an alias on a GroupBy node is written too.
        SA = " GROUP BY "
        For Each Col In GroupBy
            SQL.AppendLine(SA + Expresion(Col))
            SA = ","
        Next

        If Having IsNot Nothing AndAlso Having.Condiciones.Count > 0 Then
            SQL.Append(" HAVING ")
            SQL.AppendLine(AddBooleanExpresion(Having))
        End If

        ' UNIONEs

        For Each U In Unions
            ' Each union part is rendered by its own generator through Build_UNION and shares
            ' Build_SQL, so its parameters land in the same result.
            SQL.AppendLine()
            SQL.AppendLine("UNION")
            SQL.AppendLine(Build_UNION(U, Build_SQL))
        Next

        SA = " ORDER BY "
        For Each Col In OrderBy
            SQL.AppendLine(SA & PrepareOrderBy(Col))
            SA = ","
        Next

        ' Runs after every part is rendered. A name that a union part already added is skipped, so
        ' for a shared name the union part's value is the one bound.
        For Each P As cParam In Parameters
            If Not Build_SQL.Paramters.contains(P.Nombre) Then
                pAddParameter(Build_SQL, P)
            End If
        Next

        Return SQL.ToString
    End Function

    ''' <summary>
    ''' Builds the SELECT, then returns it after Open_ with this generator's timeout and debug info;
    ''' nothing here closes it.
    ''' </summary>
    Public Overridable Function Build_And_Execute_Select() As cSelect_
        Try
            Dim Sel As cSelect_ = Build_SQL()
            Sel.Open_(MiDb, Me.TimeOut, DbgTipo, DbgInfo)
            Return Sel
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes INSERT INTO table(col, ...) VALUES(v, ...) with one entry per Values item, in list
    ''' order; table and column names are written as given. Example: AddValue("P1", 5, ValInt,
    ''' "qty") and AddValue_Expr(New cExpNull, "note") give "INSERT INTO T(qty,note)
    ''' VALUES(P1,NULL)". The argument, not the field of the same name, decides whether QueryNewId
    ''' is appended.
    ''' </summary>
    Public Overridable Function Build_Insert(ByVal AutonumericIdentityColumn As String) As cSelect_
        Dim Sel As New cSelect_
        Dim SQL As New StringBuilder
        Dim SQLValues As New StringBuilder
        Dim SA As String = String.Empty
        Dim StParam As String
        pNameAllParams()
        SQL.Append("INSERT INTO " + Me.Table + "(")
        SQLValues.Append(" VALUES(")
        For Each P As cParam2Insert In Values
            ' Expression entries bind nothing; only their SQL text is written.
            If Not TypeOf P Is cParam2Insert_Expr Then
                StParam = P.Nombre
                If Not Sel.Paramters.contains(StParam) Then
                    pAddParameter(Sel, P)
                End If
            End If
            SQL.Append(SA + P.column)
            SQLValues.Append(SA + Expresion(P))
            SA = ","
        Next
        SQL.Append(")")
        SQLValues.Append(")")
        SQL.AppendLine(SQLValues.ToString)
        If Not cUtilCadena.IsNull(AutonumericIdentityColumn) Then
            SQL.AppendLine(QueryNewId(AutonumericIdentityColumn))
        End If
        Sel.Query = SQL.ToString
        Return Sel
    End Function

    ''' <summary>
    ''' Writes INSERT INTO table(cols) followed by the inner query's SELECT text, taking the target
    ''' columns from this generator's Columnas. Only the inner query's SQL text is used, and the
    ''' bindings come from this generator's Parameters.
    ''' </summary>
    Public Overridable Function Build_InsertFromSubSelect(ByVal aExp As cExpSubselect, ByVal AutonumericIdentityColumn As String) As cSelect_
        Dim Sel As New cSelect_
        Dim SQL As New StringBuilder

        Dim SA As String = String.Empty
        pNameAllParams()
        SQL.Append("INSERT INTO " + Me.Table + "(")

        For Each P In Me.Columnas
            SQL.Append(SA + Expresion(P) + " ")
            SA = ","
        Next
        SQL.Append(") ")

        SQL.Append(aExp.Query.Build_SQL.Query)

        If Not cUtilCadena.IsNull(AutonumericIdentityColumn) Then
            SQL.AppendLine(QueryNewId(AutonumericIdentityColumn))
        End If
        Sel.Query = SQL.ToString

        For Each P As cParam In Me.Parameters
            If Not Sel.Paramters.contains(P.Nombre) Then
                pAddParameter(Sel, P)
            End If
        Next

        Return Sel
    End Function

    ''' <summary>
    ''' A name is assigned here as well if it is still empty. The bound value is Value as PrepareParam
    ''' gives it, so Nothing binds as DBNull.
    ''' </summary>
    Protected Overridable Sub pAddParameter(ByVal aSel As cSelect_, ByVal aP As cQueryGen.cParam)
        If cUtilCadena.IsNull(aP.Nombre) Then aP.Nombre = NewParamName()
        aSel.Paramters.Add(aP.Nombre, PrepareParam(aP))
    End Sub

    ''' <summary>
    ''' Appends a SELECT MAX of the identity column over the table. Example: column "Id" and table
    ''' "Pedidos" give " SELECT MAX(Id) Id FROM Pedidos;", where the second Id is the result
    ''' column's alias.
    ''' </summary>
    Public Overridable Function QueryNewId(ByVal AutonumericIdentityColumn As String) As String
        If cUtilCadena.IsNull(AutonumericIdentityColumn) Then
            Return String.Empty
        Else
            Return " SELECT MAX(" + AutonumericIdentityColumn + ") " & IIf(cUtilCadena.IsNull(AutonumericIdentityColumn), String.Empty, AutonumericIdentityColumn) _
                   & " FROM " & PrepareNBTablePart(Me.Table) & ";"
        End If

    End Function

    ''' <summary>
    ''' Runs the insert, plus the id query if one is requested, and returns the opened result.
    ''' </summary>
    Public Overridable Function Build_And_Execute_Insert(ByVal AutonumericIdentityColumn As String) As cSelect_
        Try
            Dim Sel As cSelect_ = Build_Insert(AutonumericIdentityColumn)
            Sel.Open_(MiDb, Me.TimeOut, Me.DbgTipo, Me.DbgInfo)
            Return Sel
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the AutonumericIdentityColumn field and closes the result at once, so any returned id
    ''' is discarded.
    ''' </summary>
    Public Overridable Sub Build_And_Execute_Insert()
        Try
            Dim Q = Build_And_Execute_Insert(AutonumericIdentityColumn)
            If Q IsNot Nothing Then
                Q.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Ejecuta un insert from sub select
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Build_And_Execute_InsertFromSubSelect(ByVal aExp As cExpSubselect)
        Try
            ' No identity column is passed, so no id query is appended.
            Dim Q = Build_InsertFromSubSelect(aExp, String.Empty)
            Q.Open_(MiDb, Me.TimeOut, Me.DbgTipo, Me.DbgInfo)
            If Q IsNot Nothing Then
                Q.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Overridable Function Build_And_Execute_InsertFromSubSelect(ByVal aExp As cExpSubselect, ByVal AutonumericIdentityColumn As String) As cSelect_
        Try


            Dim Q = Build_InsertFromSubSelect(aExp, AutonumericIdentityColumn)
            Q.Open_(MiDb, Me.TimeOut, Me.DbgTipo, Me.DbgInfo)
            Return Q
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Reads the first field of the first row, which is the QueryNewId result when an identity
    ''' column is given, and returns it as text. An empty result gives String.Empty.
    ''' </summary>
    Public Overridable Function Build_And_Execute_Insert_And_GetId(ByVal AutonumericIdentityColumn As String) As String
        Dim Sel As cSelect_ = Build_And_Execute_Insert(AutonumericIdentityColumn)
        If Sel.EOF Then
            Return String.Empty
        Else
            Dim IdTxt As String = Sel.Campo(0).ToString
            Sel.Close()
            Return IdTxt
        End If
    End Function

    ''' <summary>
    ''' Writes UPDATE table, one assignment line per Values entry, then the WHERE group. Bound
    ''' values are added as they are met, followed by the remaining Parameters used in WHERE.
    ''' Example: AddValue("P1", "x", ValStr, "nombre") gives "UPDATE T SET nombre=P1".
    ''' </summary>
    Public Overridable Function Build_Update() As cSelect_
        Dim Sel As New cSelect_
        Dim SQL As New StringBuilder
        ' The first assignment is prefixed with SET and each later one with a comma.
        Dim SA As String = " SET "
        pNameAllParams()
        SQL.Append("UPDATE " + Me.Table)
        For Each P As cParam2Insert In Values
            If TypeOf P Is cParam2Insert_Expr Then
                SQL.AppendLine(SA + P.column + "=" + Expresion(DirectCast(P, cParam2Insert_Expr).ExpToInsert))
            Else
                If Not Sel.Paramters.contains(P.Nombre) Then
                    pAddParameter(Sel, P)
                End If
                SQL.AppendLine(SA + P.column + "=" + Expresion(DirectCast(P, cParam)))
            End If
            SA = ","
        Next
        If WhereCondition IsNot Nothing AndAlso WhereCondition.Condiciones.Count > 0 Then
            ' Where
            SQL.Append(" WHERE ")
            SQL.AppendLine(AddBooleanExpresion(WhereCondition))
        End If

        For Each P As cParam In Me.Parameters
            ' The expression check matters only when a cParam2Insert_Expr has been placed in
            ' Parameters.
            If Not TypeOf P Is cParam2Insert_Expr Then
                If Not Sel.Paramters.contains(P.Nombre) Then
                    pAddParameter(Sel, P)
                End If
            End If
        Next

        Sel.Query = SQL.ToString
        Return Sel
    End Function

    ''' <summary>
    ''' Advances ParameterCont and tries P&lt;n&gt;. If BuscaParam already finds that name, ignoring
    ''' case, among Parameters or Values, it advances again. Example: with a parameter named "p2"
    ''' and the counter at 1, the call tries P2, finds p2 and returns P3.
    ''' </summary>
    Protected Overridable Function NewParamName() As String
        ParameterCont += 1
        Dim N As String = "P" + ParameterCont.ToString
        If Me(N) Is Nothing Then
            Return N
        Else
            Return NewParamName()
        End If
    End Function

    ''' <summary>
    ''' Public access to the expression renderer for callers outside the class.
    ''' </summary>
    Public Overridable Function Build_Expresion(ByVal aExp As cExp) As String
        Return Expresion(aExp)
    End Function

    ''' <summary>
    ''' Runs the update through Open_ and closes the result when it has a row.
    ''' </summary>
    Public Overridable Sub Build_And_Execute_Update()
        Try
            Dim Sel As cSelect_ = Build_Update()
            Sel.Open_(MiDb, Me.TimeOut, Me.DbgTipo, Me.DbgInfo)
            If Not Sel.EOF Then
                Sel.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Written as "DELETE FROM table WHERE ...", which every dialect reads. An empty WhereCondition
    ''' writes no WHERE clause, so every row is targeted.
    ''' </summary>
    Public Overridable Function Build_Delete() As cSelect_
        Dim Sel As New cSelect_
        Dim SQL As New StringBuilder
        Dim StParam As String
        pNameAllParams()
        ' The table name is written as given, without PrepareNBTablePart.
        SQL.Append("DELETE FROM " + Me.Table)
        If WhereCondition IsNot Nothing AndAlso WhereCondition.Condiciones.Count > 0 Then
            ' Where
            SQL.Append(" WHERE ")
            SQL.AppendLine(AddBooleanExpresion(WhereCondition))
        End If

        ' Every entry in Parameters is bound, whether or not the WHERE text uses it.
        For Each P As cParam In Me.Parameters
            StParam = P.Nombre
            If Not Sel.Paramters.contains(StParam) Then
                pAddParameter(Sel, P)
            End If
        Next
        Sel.Query = SQL.ToString
        Return Sel
    End Function

    ''' <summary>
    ''' Returns the Integer from MiDb.EjecutarComando, which runs the statement of Build_Delete.
    ''' </summary>
    Public Overridable Function Build_And_Execute_Delete() As Integer
        Try
            Dim Sel As cSelect_ = Build_Delete()
            Return MiDb.EjecutarComando(Sel.Query, Me.TimeOut, False, Me.DbgTipo, Me.DbgInfo, Sel.Paramters)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Only a SELECT returns its cSelect_. Insert, update and delete are run and Nothing is
    ''' returned, so the delete's Integer result and any insert id are dropped. An unlisted
    ''' TipoOperacion runs nothing.
    ''' </summary>
    Public Overridable Function Build_And_Execute() As cSelect_
        pNameAllParams()
        Select Case Me.TipoOperacion
            Case eTipoOperacion.ToSelect_
                Return Build_And_Execute_Select()
            Case eTipoOperacion.ToInsert_
                Build_And_Execute_Insert()
                Return Nothing
            Case eTipoOperacion.ToDelete_
                Build_And_Execute_Delete()
                Return Nothing
            Case eTipoOperacion.ToUpdate_
                Build_And_Execute_Update()
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Builds without running. The insert form never appends the id query, because it passes an
    ''' empty column.
    ''' </summary>
    Public Overridable Function Build() As cSelect_
        Select Case Me.TipoOperacion
            Case eTipoOperacion.ToSelect_
                Return Build_SQL()
            Case eTipoOperacion.ToInsert_
                Return Build_Insert(String.Empty)
            Case eTipoOperacion.ToDelete_
                Return Build_Delete()
            Case eTipoOperacion.ToUpdate_
                Return Build_Update()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The value is sent as the type the parameter declares, since a database such as PostgreSQL
    ''' does not compare a column with a value of another type ("integer = text"). Other types, and
    ''' DBNull, go as they are.
    ''' </summary>
    Public Overridable Function PrepareParam(ByVal aParam As cParam) As Object
        ' CLng rounds half to even, so a ValInt value of 2.5 binds as 2. A value that cannot
        ' convert, such as "abc" for ValInt, throws InvalidCastException.
        Dim V As Object = aParam.Value
        If V Is DBNull.Value Then Return V
        Select Case aParam.TipoDato
            Case eTipoDato.ValInt : Return CLng(V)
            Case eTipoDato.ValDec : Return CDec(V)
            Case eTipoDato.ValStr, eTipoDato.ValText : Return CStr(V)
            Case Else : Return V
        End Select
    End Function

    Protected pFinalSQL As String = String.Empty
    Public Property FinalSQL() As String
        Get
            Return pFinalSQL
        End Get
        Set(ByVal value As String)
            pFinalSQL = value
        End Set
    End Property

    ''' <summary>
    ''' Line-comment marker text; "--" in the base.
    ''' </summary>
    Public Overridable ReadOnly Property CommentaLn As String
        Get
            Return "--"
        End Get
    End Property

    ''' <summary>
    ''' Compares upper-cased, trimmed names, so " p1 " matches "P1". Parameters is searched first,
    ''' so a name present in both lists returns the Parameters entry. A Values entry with a Nothing
    ''' name is set to empty along the way.
    ''' </summary>
    Public Shared Function SHBuscaParam(ByVal Nombre As String, ByVal Params As List(Of cParam), ByVal Values As List(Of cParam2Insert)) As cParam
        Nombre = Nombre.ToUpper.Trim
        For Each P In Params
            If P.Nombre.ToUpper.Trim = Nombre Then
                Return P
            End If
        Next
        For Each P As cParam2Insert In Values
            If P.Nombre Is Nothing Then
                P.Nombre = String.Empty
            End If
            If P.Nombre.ToUpper.Trim = Nombre Then
                Return P
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps one condition in a BoolNot group, which renders as " NOT (cond) ".
    ''' </summary>
    Public Shared Function _NotCond(ByVal Cond As cQueryGen.cCond) As cBooleanExp

        Dim BC As New cQueryGen.cBooleanExp(Cond)
        BC.Booleancond = eBooleanCond.BoolNot
        Return BC

    End Function

    Public Shared Function _NotCond(ByVal StrCond As String) As cBooleanExp

        Return _NotCond(_Str2SimpleCond(StrCond))

    End Function
    ''' <summary>
    ''' Picks the operator by the first match in a fixed order, two-character operators before their
    ''' one-character prefixes, so "a&lt;=b" reads as &lt;= and not &lt;. Only the lower-cased copy
    ''' S is used for detection, and operands keep their original case as plain text nodes. Example:
    ''' "precio &gt;= 10" gives precio, MayorOIgualQue and 10. Text with no recognised operator
    ''' stays _Indefinido and renders as empty.
    ''' </summary>
    Public Shared Function _Str2SimpleCond(ByVal strCol As String) As cCond
        Dim Cc As New cCond
        Dim S As String = strCol.ToLower.Trim()
        Cc.Cond = eTipoCond._Indefinido
        Dim sep As String = String.Empty
        If S.Contains("<>") Then
            Cc.Cond = eTipoCond.DistintoDe
            sep = "<>"
        ElseIf S.Contains("<=") Then
            Cc.Cond = eTipoCond.MenorOIgualQue
            sep = "<="
        ElseIf S.Contains(">=") Then
            Cc.Cond = eTipoCond.MayorOIgualQue
            sep = ">="
        ElseIf S.Contains(">") Then
            Cc.Cond = eTipoCond.MayorQue
            sep = ">"
        ElseIf S.Contains("<") Then
            Cc.Cond = eTipoCond.MenorQue
            sep = "<"
        ElseIf S.Contains("=") Then
            Cc.Cond = eTipoCond.IgualQue
            sep = "="
        ElseIf S.Contains(" like ") Then
            Cc.Cond = eTipoCond.Like_
            ' Normalises LIKE in any case, so the split finds it. Example: "nombre LIKE 'a%'"
            ' gives the operands nombre and 'a%'.
            strCol = Replace(strCol, " LIKE ", " like ", 1, -1, CompareMethod.Text)
            sep = "like"
        ElseIf S.EndsWith(" is null") Then
            Cc.Cond = eTipoCond.IsNull
            sep = " is null"
        ElseIf S.EndsWith(" is not null") Then
            Cc.Cond = eTipoCond.IsNotNull
            sep = " is not null"
        End If
        Select Case Cc.Cond
            Case eTipoCond._Indefinido
            ' Removes the trailing keyword text, ignoring case, to leave the operand; AddCondition
            ' does not read Operador2 for these two conditions.
            Case eTipoCond.IsNull, eTipoCond.IsNotNull
                Dim Op1 As String = Replace(strCol.Trim(), sep, String.Empty, 1, -1, CompareMethod.Text)
                Cc.Operador1 = New cExp(Op1)
                Cc.Operador2 = Nothing

            Case Else
                If sep <> String.Empty Then
                    Dim A() As String = strCol.Split(New String() {sep}, StringSplitOptions.RemoveEmptyEntries)
                    Cc.Operador1 = New cExp(A(0).Trim())
                    If A.Length > 1 Then Cc.Operador2 = New cExp(A(1).Trim())
                End If
        End Select

        Return Cc
    End Function


    Public Shared Function _Str2Expresion(ByVal StrExp As String, ByVal Params As List(Of cParam), ByVal Values As List(Of cParam2Insert)) As cQueryGen.cExp
        Dim Nombre As String = StrExp.Trim()
        If Nombre.StartsWith("@") Then

            Dim A1 As String = String.Empty
            Dim A2 As String = String.Empty
            Nombre = _StrGetAliasAndTable(Nombre, A1, A2)
            Nombre = Nombre.Trim.Replace("@", String.Empty)
            Dim P As cParam = SHBuscaParam(Nombre, Params, Values)
            If P IsNot Nothing Then
                Dim ExpParam As New cExpParameter(P)
                ExpParam.AliasAs = A2
                Return ExpParam
            End If
        End If
        Return _Str2Expresion(StrExp)
    End Function


    ''' <summary>
    ''' Returns the bare name and sets Table and AliasAs through ByRef, after resetting both to
    ''' empty. Example: "t.col AS c" gives "col", with Table "t" and AliasAs "c".
    ''' </summary>
    Protected Shared Function _StrGetAliasAndTable(ByVal StrExp As String, ByRef Table As String, ByRef AliasAs As String) As String

        Dim Nombre As String
        AliasAs = String.Empty
        Table = String.Empty
        Nombre = StrExp.Trim
        If StrExp.ToUpper.Contains(" AS ") Then
            StrExp = Replace(StrExp, " as ", " AS ", 1, -1, CompareMethod.Text)
            Dim A As String() = StrExp.Split(New String() {" AS "}, StringSplitOptions.RemoveEmptyEntries)
            If A.Length > 1 Then
                Nombre = A(0).Trim
                AliasAs = A(1).Trim
            End If
        End If
        If Nombre.Contains(".") Then
            Dim AA As String() = Nombre.Split("."c)
            If AA.Length > 1 Then
                Table = AA(0)
                Nombre = AA(1)
            End If
        End If
        Return Nombre
    End Function

    ''' <summary>
    ''' A table prefix produces a cExpCol; otherwise the result is a plain cExp, written verbatim.
    ''' </summary>
    Public Shared Function _Str2Expresion(ByVal StrExp As String) As cQueryGen.cExp

        Dim AliasAs As String = String.Empty
        Dim Table As String = String.Empty
        StrExp = _StrGetAliasAndTable(StrExp, Table, AliasAs)

        If cUtilCadena.IsNull(Table) Then

            Return New cExp(StrExp, AliasAs)
        Else
            Return New cExpCol(StrExp, AliasAs, Table)

        End If

    End Function

    ''' <summary>
    ''' Splits on one connective only: " and " is checked first, then " or ", and a leading "not "
    ''' recurses on the rest. With no connective, sep stays empty and Strings.Split returns the
    ''' whole text, which becomes a single condition.
    ''' </summary>
    Public Shared Function _Str2BooleanExpresion(ByVal StrCond As String) As cQueryGen.cBooleanExp
        Dim S As String = StrCond.ToLower.Trim()
        Dim sep As String = String.Empty
        Dim BC As New cQueryGen.cBooleanExp
        If S.Contains(" and ") Then
            sep = " and "
            BC.Booleancond = eBooleanCond.BoolAnd
        ElseIf S.Contains(" or ") Then
            sep = " or "
            BC.Booleancond = eBooleanCond.BoolOr

        ElseIf S.StartsWith("not ") Then
            BC.Booleancond = eBooleanCond.BoolNot
            BC.Condiciones.Add(_Str2BooleanExpresion(StrCond.Trim.Substring(4)))
            Return BC
        End If
        Dim A() As String = Strings.Split(StrCond.Trim, sep, -1, CompareMethod.Text)
        For I As Integer = 0 To A.Length - 1
            BC.Condiciones.Add(_Str2SimpleCond(A(I)))
        Next
        Return BC
    End Function

    ''' <summary>
    ''' Names the parameter "P" plus the column, cut to 30 characters; for example, column
    ''' "Descripcion" gives "PDescripcion". A Nothing value becomes an expression entry that writes
    ''' NULL instead of a bound string.
    ''' </summary>
    Public Shared Function _Param2Insert_Str(ByVal Value As String, ByVal Column As String) As cParam2Insert
        Dim N As String
        N = "P" + Column
        If N.Length > 30 Then
            N = N.Substring(0, 30)
        End If
        If Value IsNot Nothing Then
            Return New cParam2Insert(N, Value, eTipoDato.ValStr, Column)
        Else
            Return New cParam2Insert_Expr(New cExpNull, Column)
        End If
    End Function

    ''' <summary>
    ''' A value bound to a named column for INSERT or UPDATE; the builders write column into the SQL
    ''' as it is given.
    ''' </summary>
    Public Class cParam2Insert
        Inherits cParam
        Public column As String
        ''' <summary>
        ''' Column-only form, with no name, no value and the Genrico type; the name is assigned at
        ''' build time.
        ''' </summary>
        Sub New(ByVal aColumn As String)
            column = aColumn
            Me.Nombre = String.Empty
            Me.pValue = Nothing
            TipoDato = eTipoDato.Genrico
        End Sub


        Sub New(ByVal aNombre As String, ByVal aValue As Object, ByVal aTipo As eTipoDato, ByVal aColumn As String)
            MyBase.new(aNombre, aValue, aTipo)
            column = aColumn
        End Sub
    End Class

    ''' <summary>
    ''' A value entry whose SQL is the expression text. Its own Value stays Nothing, and
    ''' Build_Insert and Build_Update do not bind it.
    ''' </summary>
    Public Class cParam2Insert_Expr
        Inherits cQueryGen.cParam2Insert

        Public ExpToInsert As cExp
        Public Sub New(ByVal aNombre As String, ByVal aExp As cExp, ByVal aTipo As eTipoDato, ByVal aColumn As String)
            MyBase.New(aNombre, Nothing, aTipo, aColumn)
            Me.ExpToInsert = aExp
        End Sub

        Sub New(ByVal aExp As cExp, ByVal aColumn As String)
            MyBase.New(aColumn, Nothing, eTipoDato.Genrico, aColumn)
            Me.ExpToInsert = aExp
        End Sub
    End Class

End Class
