Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Security.Cryptography

''' <summary>
''' Shared string helpers for blank tests, splitting, quoting text for SQL, JavaScript and URLs,
''' accent normalization and HTML tag stripping; the class has no instance state, and the constant
''' and the regex table below are its only fields.
''' </summary>
<Serializable()> Public Class cUtilCadena
    ''' <summary>
    ''' Characters allowed as the first character of a name in IsValidName; unlike the set used
    ''' there for the remaining characters, it has no underscore, so a name cannot begin with "_".
    ''' </summary>
    Private Const CaracteresValidos As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
    ''' <summary>
    ''' Pattern and replacement pairs that SanitizeHTML applies in row order with IgnoreCase.
    ''' Iframe, input and button tags are removed outright. Script, textarea and select opening tags
    ''' become "[Ð" and closing tags become "ß]", so the later row matching "[Ð" up to "ß]" deletes
    ''' each such element together with its content. That row must stay after all the marker rows.
    ''' The last row removes on-event attributes inside any tag that remains.
    ''' </summary>
    Public Shared ReadOnly ExPChckScript(,) As String = {{"(?i)\<iframe.*?\/\>", ""},
                                                         {"<iframe[^/]+?(?:\"".*?\""|'.*?'|.*?)*?>", ""},
                                                         {"(?i)\<input.*?\/\>", ""},
                                                         {"<input[^/]+?(?:\"".*?\""|'.*?'|.*?)*?>", ""},
                                                         {"(?i)\<button.*?\/\>", ""},
                                                         {"<button[^/]+?(?:\"".*?\""|'.*?'|.*?)*?>", ""},
                                                         {"<script\b[^>]*>", "[Ð"},
                                                         {"<\/script\s*>", "ß]"},
                                                         {"<textarea\b[^>]*>", "[Ð"},
                                                         {"<\/textarea\s*>", "ß]"},
                                                         {"<select\b[^>]*>", "[Ð"},
                                                         {"<\/select\s*>", "ß]"},
                                                         {"\[Ð[^ß]*ß]", ""},
                                                         {"(?<=<[^>]*)\son\w+\s*=\s*(?:\"".*?\""|'.*?'|[^\s>]+)", ""}}

    ''' <summary>
    ''' Uses an ordinal, case-insensitive search, so "ABC" contains "b"; a null Cadena gives False.
    ''' </summary>
    Public Shared Function ContanisIgnoreCase(Cadena As String, Search As String) As Boolean
        If Cadena Is Nothing Then Return False
        Return Cadena.IndexOf(Search, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Shared Function MyIsNumeric(Cadena As String) As Boolean
        Return IsNumeric(Cadena)
    End Function
    ''' <summary>
    ''' Colons and pipes become spaces, so "a:b|c" gives "a b c"; null gives "". The return type is
    ''' undeclared, so callers receive an Object.
    ''' </summary>
    Public Shared Function CadenaParaValorDeLog(S As String)
        If S Is Nothing Then Return ""

        Return S.Replace(":", " ").Replace("|", " ")
    End Function
    ''' <summary>
    ''' Null, empty and whitespace-only strings all count as null here; IsNotNull is the exact
    ''' negation.
    ''' </summary>
    Public Shared Function IsNull(Cadena As String) As Boolean
        If Cadena Is Nothing Then Return True
        Return String.IsNullOrEmpty(Cadena.Trim)
    End Function
    Public Shared Function IsNotNull(Cadena As String) As Boolean
        If Cadena Is Nothing Then Return False
        Return Not String.IsNullOrEmpty(Cadena.Trim)
    End Function


    ''' <summary>
    ''' Upper-cases the first character and every character that follows any character of
    ''' CaracteresAnteriores, and lower-cases the rest. Passing "" selects the default space and
    ''' comma. For example, "hola,mUNDO x" gives "Hola,Mundo X".
    ''' </summary>
    Public Shared Function Titulo(ByVal Cad As String, Optional CaracteresAnteriores As String = "") As String
        Dim Siguiente As Boolean = True
        Dim C As String
        Dim RetVal As String
        Dim I As Integer

        RetVal = ""
        If CaracteresAnteriores = "" Then CaracteresAnteriores = " ,"

        ' The loop runs one step past the end; Mid beyond the length returns "", so that step
        ' appends nothing.
        For I = 1 To Len(Cad) + 1
            C = Mid(Cad, I, 1)
            RetVal = RetVal & IIf(Siguiente, UCase(C), LCase(C))
            ' InStr returns the position found, or 0 if there is none; converting it to Boolean
            ' makes any match mean that the next character is upper-cased.
            Siguiente = InStr(1, CaracteresAnteriores, C)
        Next
        Titulo = RetVal
    End Function
    ''' <summary>
    ''' Fills the %0%, %1%, … placeholders in the template with the parameters in order, matching
    ''' case-insensitively through Reemplazar. For example, ("Falta %0% en %1%", "dato", "tabla")
    ''' gives "Falta dato en tabla". Any runtime error returns the template wrapped in "[[[[ " and "
    ''' ]]]]".
    ''' </summary>
    Public Shared Function Cadena(IdoCadena As Object, ParamArray aParam() As Object) As String
        On Error GoTo Error1

        ' A numeric template is turned into its string form; anything else is converted implicitly
        ' on assignment.
        If IsNumeric(IdoCadena) Then
            Cadena = IdoCadena.ToString
        Else
            Cadena = IdoCadena
        End If

        ' With no parameters there is nothing to read in aParam(0).
        If aParam Is Nothing OrElse aParam.Length = 0 Then Exit Function

        Dim i As Integer

        Dim par As Object
        ' The parameters may arrive as separate arguments or as one array in the first slot; the
        ' array is used as the list in the second case.
        If IsArray(aParam(0)) Then
            par = aParam(0)
        Else
            par = aParam
        End If

        If UBound(par) = -1 Then Exit Function

        Dim S As String

        ' Reemplazar is called with Todas=True, so a placeholder that appears twice is filled both
        ' times; "%1%" does not match inside "%10%".
        For i = 0 To UBound(par)
            S = par(i)

            ' The ODBC SQL Server driver prefix is stripped from each value. A null or empty value
            ' comes back from Reemplazar as "", which erases its placeholder.
            S = Reemplazar(S, "[Microsoft][ODBC SQL Server Driver][SQL Server]", "", True)
            Cadena = Reemplazar(Cadena, "%" & i & "%", S, True)
        Next
        Exit Function
Error1:
        Cadena = "[[[[ " & IdoCadena & " ]]]]"
    End Function
    ''' <summary>
    ''' Returns the text before the first separator and leaves the rest in Cad through ByRef:
    ''' Cad="uno dos tres" returns "uno" and leaves "dos tres". Mid(Cad, i + 1) skips exactly one
    ''' character after the match. With no separator, it returns the whole string and empties Cad.
    ''' </summary>
    Public Shared Function PalabraCortada(ByRef Cad As String, Optional Separador As Object = " ") As String
        On Error GoTo Error1
        Dim i As Long
        Dim S As String

        i = InStr(1, Cad, Separador)
        If i Then
            S = Mid(Cad, 1, i - 1)
            Cad = Mid(Cad, i + 1)
            Return S
        Else
            S = Mid(Cad, 1)
            Cad = ""
            Return S
        End If
        Exit Function
Error1:
        Return ""
    End Function

    ''' <summary>
    ''' Case-insensitive replacement (CompareMethod.Text) starting at position 1. Todas selects all
    ''' occurrences (-1) or only the first. Null Esto or Por is treated as "". A null or empty
    ''' Origen, or any error, returns "".
    ''' </summary>
    Public Shared Function Reemplazar(Origen As Object, Esto As Object, Por As Object, Todas As Boolean) As String
        On Error GoTo Error1
        If Origen Is Nothing Or Origen = "" Then Return ""
        Return Replace(IIf(IsNothing(Origen), "", Origen), IIf(IsNothing(Esto), "", Esto), IIf(IsNothing(Por), "", Por),
             1, IIf(Todas, -1, 1), CompareMethod.Text)
        Exit Function
Error1:
        Return ""
    End Function
    ''' <summary>
    ''' Turns a comma-decimal, dot-thousands number into dot-decimal by going through a temporary
    ''' "C": "1.234,5" becomes "1.234C5", then "1234C5", then "1234.5". Because the replacement
    ''' ignores case, any "c" or "C" already in the input also becomes ".".
    ''' </summary>
    Public Shared Function ValorNum(Cad As String) As String
        On Error GoTo Error1
        Cad = Reemplazar(Cad, ",", "C", True)
        Cad = Reemplazar(Cad, ".", "", True)
        Cad = Reemplazar(Cad, "C", ".", True)
        Return Cad

        Exit Function
Error1:
        Return ""
    End Function
    ''' <summary>
    ''' Scans backwards for the last character equal, ignoring case, to Separador, and returns what
    ''' follows it: "a/b/c" with "/" gives "c". A separator longer than one character never matches,
    ''' so Cad comes back whole. For an empty Cad, Mid is called with position 0, which throws, so
    ''' the catch returns "".
    ''' </summary>
    Public Shared Function CortarPorElFinal(Cad As String, Separador As String) As String
        Try
            Dim i As Integer = Len(Cad)
            Do
                If LCase(Separador) = LCase(Mid(Cad, i, 1)) Then Exit Do
                i -= 1
            Loop While i <> 0
            Return IIf(i = 0, Cad, Mid(Cad, i + 1))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Cuts at the first (PorElFinal False) or last (PorElFinal True) single-character separator.
    ''' It returns the text before or after it, and puts the other side, separator included, in
    ''' restoCadena. "a.b.c" with "." gives "a" and restoCadena ".b.c" going forward, or "c" and
    ''' restoCadena "a.b." going backward.
    ''' </summary>
    Public Shared Function CortarPor(Cadena As String, Separador As String, PorElFinal As Boolean, Optional ByRef restoCadena As String = " ") As String
        Try
            ' When the separator is absent, the input is returned unchanged and restoCadena keeps
            ' the caller's value.
            If InStr(1, Cadena, Separador) = 0 Then Return Cadena
            Dim i As Integer

            If PorElFinal Then
                i = Len(Cadena)
                Do
                    If LCase(Separador) = LCase(Mid(Cadena, i, 1)) Then
                        restoCadena = Mid(Cadena, 1, i)
                        Exit Do
                    End If
                    i -= 1
                Loop While i <> 0
            Else
                i = 1
                Do
                    If LCase(Separador) = LCase(Mid(Cadena, i, 1)) Then
                        restoCadena = Mid(Cadena, i)
                        Exit Do
                    End If
                    i += 1
                Loop While i <= Len(Cadena)

            End If

            ' i reaches 0 only in the backward scan when nothing matched; otherwise i is the
            ' separator's one-based position.
            Return IIf(i = 0, Cadena, IIf(PorElFinal, Mid(Cadena, i + 1), Mid(Cadena, 1, i - 1)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps each listed character to its replacement through the case-insensitive Reemplazar; null
    ''' or empty input, or an error, returns "".
    ''' </summary>
    Public Shared Function CambiarCaracteresRaros(ByVal Cad As String) As String
        On Error GoTo Error1
        Cad = Reemplazar(Cad, "¥", "Ñ", True)
        Cad = Reemplazar(Cad, "¦", "ª", True)
        Cad = Reemplazar(Cad, "'", "Ñ", True)
        Cad = Reemplazar(Cad, "§", "º", True)
        Return Cad

        Exit Function
Error1:
        Return ""
    End Function
    ''' <summary>
    ''' Keeps only ASCII digits, so signs and decimal separators are dropped as well: "+34 600-12"
    ''' gives "3460012".
    ''' </summary>
    Public Shared Function QuitarCaracteresNoNumericos(Cad As String) As String
        If Cad Is Nothing Then Return ""
        Dim s, c As String
        s = ""
        For i As Integer = 0 To Cad.Length - 1
            c = Cad.Substring(i, 1)
            If "0123456789".Contains(c) Then
                s &= c
            End If
        Next

        Return s
    End Function
    ''' <summary>
    ''' Builds a SQL literal by doubling apostrophes. Truncation to MaxLength happens before
    ''' escaping, so MaxLength 2 on "O'Brien" gives "O'" and then "'O'''", which is longer than 2.
    ''' Null gives the unquoted keyword null, or "" when concomillas is False.
    ''' </summary>
    Public Shared Function SQL(cad As String, Optional concomillas As Boolean = True, Optional MaxLength As Integer = -1) As String
        If cad Is Nothing Then Return IIf(concomillas, "null", "")
        If MaxLength > 0 And cad.Length > MaxLength Then
            cad = cad.Substring(0, MaxLength)
        End If
        If concomillas Then
            Return "'" & cad.Replace("'", "''") & "'"
        Else
            Return cad.Replace("'", "''")
        End If
    End Function

    ''' <summary>
    ''' Unlike SQL, null stays Nothing instead of becoming the keyword null.
    ''' </summary>
    Public Shared Function CambiarCaracteresEspecialesSQL(Cad As String) As String
        If Cad Is Nothing Then Return Nothing
        Return Cad.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Both quote characters become an acute accent, so the text can sit inside either kind of
    ''' quoted script string.
    ''' </summary>
    Public Shared Function CambiarCaracteresEspecialesHtmlAlert(Cad As String) As String
        Cad = Cad.Replace("'", "´")
        Cad = Cad.Replace("""", "´")
        Return Cad
    End Function

    ''' <summary>
    ''' Appends C size times; size 0 or a negative size gives "". The return type is undeclared, so
    ''' the result is an Object.
    ''' </summary>
    Public Shared Function FillString(size As Integer, C As Char)
        Dim S As String = ""

        For i As Integer = 1 To size
            S &= C
        Next

        Return S
    End Function
    ''' <summary>
    ''' Only the first character of CadSep is used as the separator, so ";," splits on ';' alone. An
    ''' empty CadSep returns a one-element array holding the input.
    ''' </summary>
    Public Shared Function Split(Cadena As String, CadSep As String) As String()

        Dim Nada() As String = {Cadena}

        If CadSep.Length = 0 Then Return Nada

        Dim Sep() As Char = {CadSep.ToCharArray.GetValue(0)}

        Return Cadena.Split(Sep)

    End Function


    ''' <summary>
    ''' URL-encodes with HttpUtility.UrlEncode, so spaces become "+"; null gives "". Str2URLEncode
    ''' behaves identically.
    ''' </summary>
    Public Shared Function Str2URLParam(Cadena As String) As String
        If Cadena Is Nothing Then Return String.Empty
        Return HttpUtility.UrlEncode(Cadena)
    End Function

    ''' <summary>
    ''' Puts two backslashes before each of | : . [ ] , = so that, once the result sits inside a
    ''' JavaScript string literal, one backslash reaches the jQuery selector; null gives "".
    ''' </summary>
    Public Shared Function str2JqueryParametro(Cadena As String) As String
        If Cadena Is Nothing Then Return String.Empty
        Return Cadena.Replace("|", "\\|").Replace(":", "\\:") _
                     .Replace(".", "\\.").Replace("[", "\\[") _
                     .Replace("]", "\\]").Replace(",", "\\,") _
                     .Replace("=", "\\=")
    End Function

    ''' <summary>
    ''' Backslashes are escaped first so the backslashes added afterwards are not doubled again.
    ''' CRLF is replaced before LF and CR so that a Windows line break becomes one "\n" instead of
    ''' two. With "'", the input a'b followed by CRLF gives 'a\'b\n'. Null gives the unquoted
    ''' literal null.
    ''' </summary>
    Public Shared Function Str2JavascriptParametro(Cadena As String, TipoComilla As String) As String
        If Cadena Is Nothing Then Return "null"
        Cadena = Cadena.Replace("\", "\\").Replace(TipoComilla, "\" & TipoComilla) _
                       .Replace(vbCrLf, "\n") _
                       .Replace(vbLf, "\n") _
                       .Replace(vbCr, "\n") _
                       .Replace("%", "\%") _
                       .Replace(vbTab, "\t")

        Return TipoComilla & Cadena & TipoComilla
    End Function
    Public Shared Function Str2JavascriptParametro(Cadena As String) As String
        Return Str2JavascriptParametro(Cadena, "'")
    End Function

    Public Shared Function Str2URLEncode(Cadena As String) As String
        If Cadena Is Nothing Then Return String.Empty
        Return HttpUtility.UrlEncode(Cadena)
    End Function

    ''' <summary>
    ''' Cambia un para hacerlo compatible con las llamadas a la cadean con like 
    ''' en las SP.
    '''     Si el motor de base de datos es oracle o postgresql devuelve la
    '''        misma cadena.
    '''     En cualquier otro caso, provee o acepta caracteres comodín 
    ''' </summary>
    ''' <param name="Cadena">Cadena a normalizar</param>
    ''' <param name="BdType">Tipo de motor de base de datos</param>
    ''' <returns>Reemplaza por caracteres de comodin para admitir cualquier</returns>
    ''' <remarks>            digito en el numero</remarks>
    Public Shared Function NormalizarCadenaParaSQLLike(Cadena As String, BdType As String) As String
        ' For "oracle" and "postgresql", matched exactly and in lower case, the text is returned
        ' unchanged. Otherwise '#' is bracketed, each lower-case vowel becomes a class of its
        ' accented forms, and spaces become "%": "casa roja" gives
        ' "c[aáàäâ]s[aáàäâ]%r[oóòöô]j[aáàäâ]". Upper-case vowels are not expanded.
        Select Case BdType
            Case "oracle"
                Return Cadena
            Case "postgresql"
                Return Cadena
            Case Else
                Cadena = Cadena.Replace("#", "[#]")
                Cadena = Cadena.Replace("a", "[aáàäâ]")
                Cadena = Cadena.Replace("e", "[eéèëê]")
                Cadena = Cadena.Replace("i", "[iíìïî]")
                Cadena = Cadena.Replace("o", "[oóòöô]")
                Cadena = Cadena.Replace("u", "[uúùüû]")
                Cadena = Cadena.Replace(" ", "%")
                Return Cadena
        End Select
    End Function
    ''' <summary>
    ''' The input is normalized first for every BdType, which removes "*", "[", "]" and "%" from it.
    ''' Spaces then become "*", and '#', which matches any digit in VB Like, is bracketed so that it
    ''' matches literally.
    ''' </summary>
    Public Shared Function NormalizacadenaparaVBLike(Cadena As String, BdType As String) As String
        Cadena = NormalizarCadenaParaComparaciones(Cadena)
        Select Case BdType
            Case "oracle"
                Return Cadena
            Case "postgresql"
                Return Cadena
            Case Else
                Cadena = Cadena.Replace("#", "[#]")
                Cadena = Cadena.Replace("a", "[aáàäâ]")
                Cadena = Cadena.Replace("e", "[eéèëê]")
                Cadena = Cadena.Replace("i", "[iíìïî]")
                Cadena = Cadena.Replace("o", "[oóòöô]")
                Cadena = Cadena.Replace("u", "[uúùüû]")
                Cadena = Cadena.Replace(" ", "*")
                Return Cadena
        End Select
    End Function
    ''' <summary>
    ''' Each accented vowel is replaced by the character at the same index in sDespues, so both
    ''' strings must stay the same length and aligned; ñ and ç are left alone.
    ''' </summary>
    Public Shared Function NormalizarCadenaParaQuitarAcentos(Cadena As String) As String
        Dim sAntes, sDespues As String
        sAntes = "áàäâéèëêíìïîóòöôúùüûÁÀÄÂÉÈËÊÍÌÏÎÓÒÖÔÚÙÜÛ"
        sDespues = "aaaaeeeeiiiioooouuuuAAAAEEEEIIIIOOOOUUUU"

        For i As Integer = 0 To sAntes.Length - 1
            Cadena = Cadena.Replace(sAntes.Substring(i, 1), sDespues.Substring(i, 1))
        Next
        Return Cadena
    End Function
    ''' <summary>
    ''' Trims and lower-cases the text, then runs the double-space replacement twice. Runs of up to
    ''' four spaces end as one, but five spaces go to three and then to two.
    ''' </summary>
    Public Shared Function NormalizarCadenaParaComparaciones(Cadena As String) As String
        Dim S As String
        Cadena = Cadena.Trim.ToLower
        Cadena = Cadena.Replace("  ", " ")
        Cadena = Cadena.Replace("  ", " ")
        Cadena = NormalizarCadenaParaQuitarAcentos(Cadena)

        S = ",.';¿?¡!*[]%"
        For i As Integer = 0 To S.Length - 1
            Cadena = Cadena.Replace(S.Substring(i, 1), "")
        Next
        Return Cadena
    End Function

    ''' <summary>
    ''' Removes the characters that Windows forbids in file names; null gives "".
    ''' </summary>
    Public Shared Function NormalizarCadenaParaNombreDeFichero(Cadena As String) As String
        If Cadena Is Nothing Then Return ""
        Dim S As String

        S = "/\:*?""<>|"
        For i As Integer = 0 To S.Length - 1
            Cadena = Cadena.Replace(S.Substring(i, 1), "")
        Next
        Return Cadena
    End Function
    ''' <summary>
    ''' With Completo False, only the forbidden characters are removed, and case and accents are
    ''' kept. With True, the text is trimmed, lower-cased and has its double spaces collapsed,
    ''' forbidden characters are stripped, accented letters and ç are mapped to plain letters, and
    ''' the punctuation in S is deleted.
    ''' </summary>
    Public Shared Function NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(ByVal Cadena As String, Completo As Boolean) As String
        If Not Completo Then Return NormalizarCadenaParaNombreDeFichero(Cadena)
        If Cadena Is Nothing Then Return ""
        Dim sConAcentos, sSinAcentos As String
        sConAcentos = "áàäâéèëêíìïîóòöôúùüûÁÀÄÂÉÈËÊÍÌÏÎÓÒÖÔÚÙÜÛçÇ"
        sSinAcentos = "aaaaeeeeiiiioooouuuuAAAAEEEEIIIIOOOOUUUUcC"

        Dim S As String

        S = ",;:'´`¨^ºª<>¿?¡!%&#@|~$%€&¬=+*"""
        Cadena = Cadena.Trim.ToLower
        Cadena = Cadena.Replace("  ", " ")
        Cadena = Cadena.Replace("  ", " ")

        Cadena = NormalizarCadenaParaNombreDeFichero(Cadena)


        For i As Integer = 0 To sConAcentos.Length - 1
            Cadena = Cadena.Replace(sConAcentos.Substring(i, 1), sSinAcentos.Substring(i, 1))
        Next

        For i As Integer = 0 To S.Length - 1
            Cadena = Cadena.Replace(S.Substring(i, 1), "")
        Next

        Return Cadena
    End Function


    ''' <summary>
    ''' Returns the zero-based start of the last match, found by scanning left to right without
    ''' overlap. For "a.b.c" with ".", the first match gives P=1 and offset 2, the rest is "b.c",
    ''' the next gives P=2+1=3, and 3 is returned. Because matches do not overlap, "aaa" with "aa"
    ''' gives 0.
    ''' </summary>
    Public Shared Function IndexOfBack(Cadena As String, CadenaABuscar As String) As Integer
        If Cadena Is Nothing Or CadenaABuscar Is Nothing Then Return -1
        If Cadena.IndexOf(CadenaABuscar) = -1 Then Return -1
        Dim S As String = Cadena
        Dim P As Integer = 0
        Dim Desplazamiento As Integer = 0

        Do While S.IndexOf(CadenaABuscar) <> -1
            P = Desplazamiento + S.IndexOf(CadenaABuscar)
            Desplazamiento = P + CadenaABuscar.Length
            S = S.Substring(S.IndexOf(CadenaABuscar) + CadenaABuscar.Length)
        Loop

        Return P
    End Function
    ''' <summary>
    ''' Longer strings are cut to PosTruncar characters plus "...", so "abcdef" with 3 gives
    ''' "abc...", six characters in all.
    ''' </summary>
    Public Shared Function EfectoTruncar(Cadena As String, PosTruncar As Integer) As String
        If Cadena Is Nothing Then Return Cadena
        Return If(Cadena.Length > PosTruncar, Cadena.Substring(0, PosTruncar) & "...", Cadena)
    End Function
    ''' <summary>
    ''' Like SQL without quotes, but null gives "" and MaxSize 0 means no truncation; truncation
    ''' still happens before the apostrophes are doubled.
    ''' </summary>
    Public Shared Function CadenaSQL(texto As String, Optional MaxSize As Integer = 0) As String
        If texto Is Nothing Then Return ""
        If texto.Length > MaxSize And MaxSize > 0 Then
            texto = texto.Substring(0, MaxSize)
        End If
        Return texto.Replace("'", "''")
    End Function

    ''' <summary>
    ''' IsNumeric guards CInt, which rounds halves to even ("2.5" gives 2); an overflow is caught,
    ''' and the fallback value is returned.
    ''' </summary>
    Public Shared Function Str2Int(Cadena As String, Optional ValorAlternativo As Integer = 0) As Integer
        Try
            If IsNumeric(Cadena) Then Return CInt(Cadena)
        Catch ex As Exception

        End Try
        Return ValorAlternativo
    End Function
    Public Shared Function Str2Num(Cadena As String, Optional ValorAlternativo As Double = 0) As Double
        Try
            If IsNumeric(Cadena) Then Return CDbl(Cadena)
        Catch ex As Exception

        End Try
        Return ValorAlternativo
    End Function
    ''' <summary>
    ''' Round-trips through Double and returns its string form, so "007" gives "7".
    ''' </summary>
    Public Shared Function Str2StrNum(Cadena As String, Optional ValorAlternativo As String = "") As String
        Try
            If IsNumeric(Cadena) Then Return CDbl(Cadena).ToString
        Catch ex As Exception

        End Try
        Return ValorAlternativo
    End Function

    ''' <summary>
    ''' Blank input returns the fallback value. Numbers go through CInt, so "0.4" rounds to 0 and
    ''' gives False, while "0.6" gives True. The words false/no and true/si/sí/sì are recognized;
    ''' anything else returns the fallback.
    ''' </summary>
    Public Shared Function Str2Bool(Cadena As String, Optional ValorAlternativo As Boolean = False) As Boolean
        Try
            If IsNull(Cadena) Then Return ValorAlternativo
            Cadena = Cadena.ToLower.Trim
            If IsNumeric(Cadena) Then Return IIf(CInt(Cadena) = 0, False, True)
            If Cadena = "false" Or Cadena = "no" Then Return False
            If Cadena = "true" Or Cadena = "si" Or Cadena = "sí" Or Cadena = "sì" Then Return True
            Return ValorAlternativo
        Catch ex As Exception
            Return ValorAlternativo
        End Try
    End Function

    Public Shared Function Str2InnerHtmlEncode(ByVal Cadena As String) As String
        Return HttpUtility.HtmlEncode(Cadena)
    End Function
    ''' <summary>
    ''' Wraps the trimmed text as "[%¬text%]": "Hola " gives "[%¬Hola%]". Text already containing
    ''' "[%¬", checked before trimming, is returned as is, and a leading "¬" is not added twice.
    ''' </summary>
    Public Shared Function SubcadenaParaTraducir(subcadena As String)
        If subcadena Is Nothing Then Return String.Empty
        If subcadena.Contains("[%¬") Then Return subcadena
        subcadena = subcadena.Trim
        Return "[%" & IIf(subcadena.StartsWith("¬"), String.Empty, "¬") & subcadena & "%]"
    End Function
    Public Shared Function Truncar(Cadena As String, MaxChar As Integer) As String
        If Cadena Is Nothing Then Return Nothing
        ' Unlike EfectoTruncar, no ellipsis is added.
        If Cadena.Length <= MaxChar Then Return Cadena
        Return Cadena.Substring(0, MaxChar)
    End Function
    ''' <summary>
    ''' Wrapping both the list and the item in commas forces whole-item matches: "ab,cd" contains
    ''' "ab" but not "a". Only the ends are trimmed, so "ab, cd" does not match "cd".
    ''' </summary>
    Public Shared Function ListaSeparadaConComasContiene(Lista As String, cadena As String) As Boolean
        If IsNull(Lista) Then Return False
        If IsNull(cadena) Then Return False
        Return ("," & Lista.Trim.ToLower & ",").Contains("," & cadena.Trim.ToLower & ",")
    End Function

    ''' <summary>
    ''' Fills Tam bytes from the cryptographic generator and maps each byte to a character through
    ''' Mod 36 over the 36-character alphabet; a Tam of zero or less gives "".
    ''' </summary>
    Public Shared Function RamdomString(Tam As Integer) As String
        If Tam <= 0 Then Return String.Empty

        Dim Letras As String = "1234567890qwertyuiopasdfghjklzxcvbnm"
        RamdomString = ""
        Using Rd As New RNGCryptoServiceProvider()
            Dim Bytes(Tam - 1) As Byte
            Rd.GetBytes(Bytes)
            For i As Integer = 1 To Tam
                RamdomString &= Letras.Chars(Bytes(i - 1) Mod Letras.Length)
            Next
        End Using

    End Function

    ''' <summary>
    ''' Solo es capaz de formatar una línea 
    ''' </summary>
    ''' <param name="Cadena">Cadena origen</param>
    ''' <param name="Divisor1">Prmer caracter usado para separar especificaiones</param>
    ''' <param name="Divisor2">Segundo caracter usado para separar nombre de valor</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DobleSplit(Cadena As String, Divisor1 As String, Divisor2 As String) As SortedList
        ' Parses "a=1;b=2" (Divisor1 ";", Divisor2 "=") into a SortedList keyed by trimmed,
        ' lower-cased names. Blank entries and empty names are skipped, and a later duplicate name
        ' overwrites the earlier one.
        Dim L As New SortedList

        If IsNull(Cadena) Then Return L

        Dim Especificaciones() As String = Cadena.Split(Divisor1)

        For i As Integer = 0 To Especificaciones.Length - 1
            If Not IsNull(Especificaciones(i)) Then
                Dim Partes() As String = Especificaciones(i).Split(Divisor2)
                Dim Nombre As String = Partes(0).Trim.ToLower

                If Nombre IsNot String.Empty Then
                    Dim Valor As Object = ""
                    ' A name without Divisor2 gets "". Extra pieces are rejoined, so "url=x=y"
                    ' stores "x=y" under "url".
                    If Partes.Length > 1 Then Valor = Partes(1)
                    For z As Integer = 2 To Partes.Length - 1
                        Valor &= Divisor2 & Partes(z)
                    Next
                    Valor = Valor.trim

                    L(Nombre) = Valor
                End If
            End If
        Next
        Return L
    End Function
    ''' <summary>
    ''' Counts non-overlapping occurrences as the number of split pieces minus one: "a,b,,c" with
    ''' "," gives 3.
    ''' </summary>
    Public Shared Function CuentaOcurrencias(Cadena As String, Ocurrencia As String)
        If Ocurrencia Is Nothing Or Cadena Is Nothing Then Return 0
        Return Cadena.Split(New String() {Ocurrencia}, StringSplitOptions.None).Length - 1
    End Function
    ''' <summary>
    ''' Converts any value to a trimmed string; null gives "". Under Resume Next, a failing
    ''' conversion leaves "".
    ''' </summary>
    Public Shared Function aPantalla(ByVal Dato) As String
        Dim aRetVal As String
        aRetVal = ""
        On Error Resume Next
        If Dato IsNot Nothing Then
            aRetVal = Trim(Mid(Dato, 1))
        End If

        aPantalla = aRetVal
        Exit Function

    End Function
    Public Shared Function StrIsMail(ByVal cadenaMail As String) As Boolean
        If cadenaMail Is Nothing Then Return False
        Return Regex.IsMatch(cadenaMail, "^([\w-]+\.)*?[\w-]+@[\w-]+\.([\w-]+\.)*?[\w]+$")
    End Function


    ''' <summary>
    ''' The first character must be an ASCII letter or digit and the rest may add underscores: "a_1"
    ''' passes, while "_a" and "a-b" fail; blank names fail.
    ''' </summary>
    Public Shared Function IsValidName(name As String) As Boolean
        If IsNull(name) Then Return False
        Dim Complementarios As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789_"

        If Not CaracteresValidos.Contains(name.Chars(0)) Then Return False
        For Each C As Char In name
            If Not Complementarios.Contains(C) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Shared Function Capitalizar(cadena As String) As String
        If IsNull(cadena) Then Return String.Empty

        Return StrConv(cadena, VbStrConv.ProperCase)

    End Function

    Public Shared Function AddError(cadena As String) As String
        If IsNull(cadena) Then Return String.Empty
        ' The prefix test runs on the trimmed text, but the original untrimmed string is what is
        ' returned.
        If cadena.Trim.StartsWith("ERROR:") Then Return cadena
        Return "ERROR: " & cadena
    End Function

    ''' <summary>
    ''' Applies every ExPChckScript row in order; an exception from one row is swallowed and the
    ''' remaining rows still run. Blank input gives "".
    ''' </summary>
    Public Shared Function SanitizeHTML(Cadena As String) As String
        If IsNull(Cadena) Then Return String.Empty
        For i As Integer = 0 To ExPChckScript.GetLength(0) - 1
            Try
                Cadena = System.Text.RegularExpressions.Regex.Replace(Cadena, ExPChckScript(i, 0), ExPChckScript(i, 1), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Catch ex As Exception

            End Try

        Next

        Return Cadena
    End Function

End Class
