''' <summary>
''' The text helpers of cUtilCadena and StringTuning, and the string stack.
''' </summary>
Public Class CadenaTests

    <Fact>
    Public Sub BlanksAndTemplates()
        Assert.True(cUtilCadena.IsNull("  "))
        Assert.True(cUtilCadena.IsNull(Nothing))
        Assert.True(cUtilCadena.IsNotNull(" a "))
        Assert.Equal("hello", cUtilCadena.Cadena("hello"))
        ' Each %n% placeholder takes the n-th extra argument as text, so "v=%0% %1%" with "a" and
        ' 5 gives "v=a 5".
        Assert.Equal("v=a 5", cUtilCadena.Cadena("v=%0% %1%", "a", 5))
        Assert.Equal("x=5", cUtilCadena.Cadena("x=%0%", 5))
        ' An Object array passed on its own is spread over the placeholders rather than treated as
        ' a single argument.
        Assert.Equal("a-b", cUtilCadena.Cadena("%0%-%1%", New Object() {"a", "b"}))
        Assert.Equal("42", cUtilCadena.Cadena(42))
    End Sub

    <Fact>
    Public Sub CuttingAndSplitting()
        Dim Resto As String = "uno dos tres"
        ' PalabraCortada takes its argument ByRef. It returns the first word and leaves the rest,
        ' without the separating space, in the variable.
        Assert.Equal("uno", cUtilCadena.PalabraCortada(Resto))
        Assert.Equal("dos tres", Resto)
        Assert.Equal("c.txt", cUtilCadena.CortarPorElFinal("a\b\c.txt", "\"))
        Assert.Equal("c.txt", New StringTuning("a\b\c.txt").CortarPorElFinal("\"))
        ' With no separator the whole text comes back, and an empty text gives an empty result.
        Assert.Equal("sin", New StringTuning("sin").CortarPorElFinal("\"))
        Assert.Equal("", New StringTuning("").CortarPorElFinal("\"))
        Dim Antes As String = ""
        ' With the flag True, CortarPor returns the part after the last separator; with False, the
        ' part before the first one. The ByRef argument receives the other side, separator
        ' included: "a/b/" and "/b/c".
        Assert.Equal("c", cUtilCadena.CortarPor("a/b/c", "/", True, Antes))
        Assert.Equal("a/b/", Antes)
        Assert.Equal("a", cUtilCadena.CortarPor("a/b/c", "/", False, Antes))
        Assert.Equal("/b/c", Antes)
        ' A separator at the very end leaves just "=" as the remainder.
        Assert.Equal("clave", cUtilCadena.CortarPor("clave=", "=", False, Antes))
        Assert.Equal("=", Antes)
        Assert.Equal({"a", "b", "c"}, cUtilCadena.Split("a;b;c", ";"))
        ' DobleSplit trims and lower-cases the keys, trims the values and splits each pair only at
        ' its first "=". It skips empty entries, so " Ancho = 10=px " becomes key "ancho" with
        ' value "10=px", and the keys come back sorted.
        Dim Pares As SortedList = cUtilCadena.DobleSplit("Color=rojo; Ancho = 10=px ;;", ";", "=")
        Assert.Equal({"ancho", "color"}, Pares.Keys.Cast(Of String))
        Assert.Equal("10=px", Pares("ancho"))
        ' The index is zero-based and points at the last "-" in "ab-cd-ef".
        Assert.Equal(5, cUtilCadena.IndexOfBack("ab-cd-ef", "-"))
        Assert.Equal(2, cUtilCadena.CuentaOcurrencias("a--b--c", "--"))
        Assert.Equal(0, cUtilCadena.CuentaOcurrencias("abc", "--"))
    End Sub

    <Fact>
    Public Sub ReplacingAndCleaning()
        ' With True, the pattern "A" replaces both lower-case letters. With False, only the first
        ' "a" changes.
        Assert.Equal("xBx", cUtilCadena.Reemplazar("aBa", "A", "x", True))
        Assert.Equal("xBa", cUtilCadena.Reemplazar("aBa", "a", "x", False))
        Assert.Equal("", cUtilCadena.Reemplazar(Nothing, "a", "x", True))
        ' Each listed character maps to exactly one replacement, so four characters in give four
        ' out.
        Assert.Equal("ÑªÑº", cUtilCadena.CambiarCaracteresRaros("¥¦'§"))
        Assert.Equal("0123", cUtilCadena.QuitarCaracteresNoNumericos("a0-1.2 3"))
        Assert.Equal("00", cUtilCadena.FillString(2, "0"c))
        ' Each word is capitalised and its remaining letters lowered, including the word that
        ' follows a comma.
        Assert.Equal("Juan De La Torre,Ana", cUtilCadena.Titulo("juan DE la torre,ana"))
        Assert.Equal("abc", cUtilCadena.Truncar("abcdef", 3))
        Assert.Equal("ab", cUtilCadena.Truncar("ab", 3))
    End Sub

    <Fact>
    Public Sub SqlLiteralsAndLikePatterns()
        ' SQL wraps the text in quotes and doubles each single quote. Given a length, it truncates
        ' before quoting, and Nothing yields the bare keyword null.
        Assert.Equal("'O''Neil'", cUtilCadena.SQL("O'Neil"))
        Assert.Equal("'abc'", cUtilCadena.SQL("abcdef", True, 3))
        Assert.Equal("null", cUtilCadena.SQL(Nothing))
        ' CadenaSQL truncates first and then doubles quotes, so the two characters "O'" become
        ' "O''" with no enclosing quotes.
        Assert.Equal("O''", cUtilCadena.CadenaSQL("O'Neil", 2))
        ' For sqlserver, each vowel becomes a bracket class of its accented forms and each space
        ' becomes %. For postgresql, the text comes back unchanged.
        Assert.Equal("c[aáàäâ]s[aáàäâ]%n[uúùüû][eéèëê]v[aáàäâ]", cUtilCadena.NormalizarCadenaParaSQLLike("casa nueva", "sqlserver"))
        Assert.Equal("casa nueva", cUtilCadena.NormalizarCadenaParaSQLLike("casa nueva", "postgresql"))
    End Sub

    <Fact>
    Public Sub NormalisingForComparisonsAndFileNames()
        Assert.Equal("AEIOUaeiouA", cUtilCadena.NormalizarCadenaParaQuitarAcentos("ÁÈÏÔÛáèïôûÂ"))
        ' The comparison form lowers case, strips accents and punctuation, and collapses spaces,
        ' but keeps ñ.
        Assert.Equal("que tal señor", cUtilCadena.NormalizarCadenaParaComparaciones("  ¿Qué   tal, señor?"))
        ' Characters not allowed in file names are removed, while spaces and the extension stay.
        Assert.Equal("informe 2024.txt", cUtilCadena.NormalizarCadenaParaNombreDeFichero("inf*orme 2024?.txt"))
        ' With the flag, the name is also trimmed, lower-cased and stripped of accents and
        ' symbols, again keeping ñ.
        Assert.Equal("cancion ñiño.mp3", cUtilCadena.NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares("  Canción  Ñiño!.mp3", True))
    End Sub

    <Fact>
    Public Sub WebEncoding()
        Assert.Equal("a+b%26c%3d", cUtilCadena.Str2URLParam("a b&c="))
        ' The result is wrapped in single quotes, with quotes and the percent sign
        ' backslash-escaped and CR LF turned into one \n. Nothing gives null.
        Assert.Equal("'it\'s\n50\%'", cUtilCadena.Str2JavascriptParametro("it's" & vbCrLf & "50%"))
        Assert.Equal("null", cUtilCadena.Str2JavascriptParametro(Nothing))
        ' Backslashes are doubled as well, so the input "\'" becomes "\\\'".
        Assert.Equal("'c:\\d\\\'x\\'", cUtilCadena.Str2JavascriptParametro("c:\d\'x\"))
        Assert.Equal("&lt;b&gt;&amp;", cUtilCadena.Str2InnerHtmlEncode("<b>&"))
        ' SanitizeHTML keeps allowed tags and attributes. It drops script elements with their
        ' content, input tags, and event attributes whether quoted or not.
        Assert.Equal("<p>hola</p>", cUtilCadena.SanitizeHTML("<p>hola</p><script>alert(1)</script><input type=""text"" />"))
        Assert.Equal("<p class=""a"">hola</p>", cUtilCadena.SanitizeHTML("<p class=""a"" onclick=""alert(1)"" onmouseover=x>hola</p><script src=""x.js"" type=""text/javascript""></script>"))
    End Sub

    <Fact>
    Public Sub ParsingAndChecks()
        Assert.Equal(12, cUtilCadena.Str2Int("12"))
        Assert.Equal(-1, cUtilCadena.Str2Int("doce", -1))
        Assert.Equal(2.5, cUtilCadena.Str2Num("2.5"))
        ' Under es-ES, Str2Num reads "." as the thousands mark and "," as the decimal mark.
        Using New Cultura("es-ES")
            Assert.Equal(1234.5, cUtilCadena.Str2Num("1.234,5"))
            Assert.Equal("2,5", cUtilCadena.Str2StrNum("2,5"))
        End Using
        ' "Sí" counts as true. The second argument is the result for unreadable text, so "quizá"
        ' gives True while "0" still gives False.
        Assert.True(cUtilCadena.Str2Bool("Sí"))
        Assert.False(cUtilCadena.Str2Bool("0", True))
        Assert.True(cUtilCadena.Str2Bool("quizá", True))
        Assert.True(cUtilCadena.StrIsMail("ana.gil@correo.es"))
        Assert.False(cUtilCadena.StrIsMail("ana@correo"))
        Assert.True(cUtilCadena.IsValidName("tabla_1"))
        ' cUtilCadena.IsValidName refuses a leading underscore.
        Assert.False(cUtilCadena.IsValidName("_tabla"))
        ' Items are trimmed and compared without case, and only whole items match, so "b" is not
        ' found in "abc".
        Assert.True(cUtilCadena.ListaSeparadaConComasContiene("abc,DEF", " def"))
        Assert.False(cUtilCadena.ListaSeparadaConComasContiene("abc,def", "b"))
    End Sub

    <Fact>
    Public Sub StringStackPushesPopsAndSkipsOmittedItems()
        ' Items are separated by "|" with the top first. The lookup answers True for "b,1", yet
        ' the pops then return only "c" and "a", and an empty stack pops an empty value.
        Dim Pila As New cStringStack("b,1|a")
        Pila.Push(New cStringStackItem("c"))
        Assert.Equal("c|b,1|a", Pila.ToString)
        Assert.True(Pila("b,1"))
        Assert.Equal("c", Pila.Peek.Value)
        Assert.Equal("c", Pila.Pop.Value)
        Assert.Equal("a", Pila.Pop.Value)
        Assert.Equal("", Pila.Pop.Value)
        Assert.Equal("", Pila.ToString)
    End Sub

End Class
