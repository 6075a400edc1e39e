Imports System.IO
Imports System.Web.UI.WebControls

''' <summary>
''' Numbers in Spanish format, fonts, XML, HTML, lists, temp files, methods called by name and
''' shell commands.
''' </summary>
Public Class UtilidadTests

    ''' <summary>
    ''' Assertions whose text depends on separators run inside the Using block with Cultura for
    ''' es-ES, where a comma marks decimals and a dot groups thousands.
    ''' </summary>
    <Fact>
    Public Sub SpanishNumbersToValuesAndBack()
        Using New Cultura("es-ES")
            Assert.Equal(1234.56, cUtilNumero.Format2Numero("1.234,56"))
            Assert.Equal("1234.56", cUtilNumero.Format2NumeroSQL("1.234,56"))
            Assert.Equal("5,00", cUtilNumero.Numero2Formato(5))
            ' Zero formats as an empty string unless the second argument is True, which gives
            ' "0,00" instead.
            Assert.Equal("", cUtilNumero.Numero2Formato(0))
            Assert.Equal("0,00", cUtilNumero.Numero2Formato(0, True))
            Assert.Equal("1.234,50", cUtilNumero.Numero2FormatoBonito(1234.5))
            ' Numero2Formato drops a trailing zero (1234.5 gives "1.234,5") and keeps two decimals
            ' at most (1234567.891 gives ",89"), while Numero2FormatoBonito pads to two decimals.
            Assert.Equal("1.234,5", cUtilNumero.Numero2Formato(1234.5))
            Assert.Equal("1.234.567,89", cUtilNumero.Numero2Formato(1234567.891))
            ' 5000000 divided by 1024 twice is about 4.77, shown with one decimal as "4,8 Mb";
            ' 2048 is exactly 2 Kb and 500 stays in bytes.
            Assert.Equal("4,8 Mb", cUtilNumero.Bytes2Formato(5000000))
        End Using
        ' These run outside the es-ES block, so their expected text holds no decimal separator and
        ' does not depend on the culture.
        Assert.Equal("500 bytes", cUtilNumero.Bytes2Formato(500))
        Assert.Equal("2 Kb", cUtilNumero.Bytes2Formato(2048))
        ' "12.9" is truncated to 12 rather than rounded, and text that is not a number returns the
        ' given default, 7.
        Assert.Equal(12L, cUtilNumero.Str2Long("12.9"))
        Assert.Equal(7L, cUtilNumero.Str2Long("doce", 7))
        Assert.Equal(2.5, cUtilNumero.Str2Double("2.5"))
    End Sub

    <Fact>
    Public Sub ObjectsToBooleans()
        ' cObj2Aux reads only false-like values as False: DBNull, " FALSE " after trimming and
        ' ignoring case, and zero; "no" and "2" both come out True.
        Assert.False(cObj2Aux.Obj2Bool(DBNull.Value))
        Assert.False(cObj2Aux.Obj2Bool(" FALSE "))
        Assert.True(cObj2Aux.Obj2Bool("no"))
        Assert.False(cObj2Aux.Obj2Bool(0))
        Assert.True(cObj2Aux.Obj2Bool("2"))
        ' cUtilObject differs from cObj2Aux: it also reads " No " as False and an empty string as
        ' True, while Nothing is False and -1 is True.
        Assert.False(cUtilObject.Obj2Boolean(" No "))
        Assert.False(cUtilObject.Obj2Boolean("false"))
        Assert.True(cUtilObject.Obj2Boolean(""))
        Assert.False(cUtilObject.Obj2Boolean(Nothing))
        Assert.True(cUtilObject.Obj2Boolean(-1))
    End Sub

    <Fact>
    Public Sub FontDescriptionAndColour()
        ' Pipe-separated fields give family, size with a "pt" suffix, then three flags read as
        ' bold, italic and underline.
        Dim F As New cUtilFuente("Arial|12pt|1|0|1")
        Assert.Equal({"Arial", "12"}, {F.FontFamily, F.Fontsize})
        Assert.Equal({True, False, True}, {F.FontBold, F.FontItalic, F.FontUnderline})
        Assert.Equal(0, F.int_FontColor)
        ' Setting the integer 255 must give the same ARGB value as Color.Red, and int_FontColor
        ' reads it back unchanged.
        F.Set_FontColor = 255
        Assert.Equal(Drawing.Color.Red.ToArgb, F.FontColor.Value.ToArgb)
        Assert.Equal(255, F.int_FontColor)
        ' Text that is not a number leaves the previous colour, 255, in place.
        F.Set_FontColor = "rojo"
        Assert.Equal(255, F.int_FontColor)
        Using New Cultura("es-ES")
            ' The size keeps a dot as its decimal separator even under es-ES.
            Assert.Equal("10.5", New cUtilFuente("Verdana|10.5pt").Fontsize)
        End Using
    End Sub

    <Fact>
    Public Sub XmlAttributesWithDefaults()
        Dim Doc As New System.Xml.XmlDocument
        ' One attribute per typed reader: a padded boolean, a fractional integer, a value beyond
        ' Int32, a double and plain text.
        Doc.LoadXml("<raiz><Nodo activo="" No "" n=""2.7"" grande=""5000000000"" d=""1.5"" t=""texto"" /></raiz>")
        ' The child lookup ignores case and surrounding spaces in the name; an unknown name gives
        ' Nothing.
        Dim Nodo As System.Xml.XmlNode = cUtilXML.GetNodoHijoXNombre(Doc.DocumentElement, " NODO ")
        Assert.Equal("texto", cUtilXML.strAttribute(Nodo, "t"))
        ' Attribute names are matched with case, so "T" is not found and the default comes back.
        Assert.Equal("def", cUtilXML.strAttribute(Nodo, "T", "def"))
        ' " No " reads False over a default of True, while plain text such as "texto" reads True.
        Assert.False(cUtilXML.BoolAttribute(Nodo, "activo", True))
        Assert.True(cUtilXML.BoolAttribute(Nodo, "t"))
        ' A Nothing node returns the default instead of failing.
        Assert.True(cUtilXML.BoolAttribute(Nothing, "activo", True))
        ' "2.7" rounds to 3, and unparseable "texto" gives the default 9.
        Assert.Equal(3, cUtilXML.IntAttribute(Nodo, "n"))
        Assert.Equal(9, cUtilXML.IntAttribute(Nodo, "t", 9))
        ' 5000000000 lies beyond the Int32 range, so lngAttribute must read it as a Long.
        Assert.Equal(5000000000L, cUtilXML.lngAttribute(Nodo, "grande"))
        Assert.Equal(1.5, cUtilXML.DblAttribute(Nodo, "d"))
        Assert.Null(cUtilXML.GetNodoHijoXNombre(Doc.DocumentElement, "otro"))
    End Sub

    <Fact>
    Public Sub ControlsRenderToHtmlAndListItemsShowTheirName()
        Dim Etiqueta As New Label With {.Text = "Hola", .ID = "e1"}
        Assert.Equal("<span id=""e1"">Hola</span>", cUtilHTML.RenderControl(Etiqueta))
        ' With no DataTextField set, each option shows the item's ToString, which must give its
        ' Nombre.
        Dim Lista As New DropDownList With {.DataSource = {New cUtilListItem With {.Nombre = "Uno", .Id = "1"}}}
        Lista.DataBind()
        Dim Panel As New Panel
        Panel.Controls.Add(Etiqueta)
        Panel.Controls.Add(Lista)
        ' The children render separated by a newline, without the Panel's own div wrapper.
        Dim Interior As String = cUtilHTML.RenderInnerHTMLControl(Panel)
        Assert.StartsWith("<span id=""e1"">Hola</span>" & Environment.NewLine & "<select", Interior)
        Assert.Contains(">Uno</option>", Interior)
        Assert.DoesNotContain("<div", Interior)
    End Sub

    <Fact>
    Public Sub ASortedListFromTheFirstColumn()
        ' Keys come from the first column: values are trimmed, DBNull becomes "" and duplicates
        ' collapse, so four rows give three sorted keys.
        Dim T As New DataTable
        T.Columns.Add("nombre")
        For Each N In {"luis ", "ana", DBNull.Value, "ana"}
            T.Rows.Add(N)
        Next
        Dim L As SortedList(Of String, String) = cUtilSortedList.GetListFromSelect(New cSelect_(T), Nothing)
        Assert.Equal({"", "ana", "luis"}, L.Keys)
    End Sub

    <Fact>
    Public Sub OldTempFilesArePurgedAndFilesCompared()
        Dim Carpeta As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Carpeta)
        ' All three files get the same text, so comparison and hash agree until one is rewritten.
        Dim Vieja As String = Path.Combine(Carpeta, "vieja.tmp"), Nueva As String = Path.Combine(Carpeta, "nueva.tmp"), Otra As String = Path.Combine(Carpeta, "otra.txt")
        For Each F In {Vieja, Nueva, Otra}
            File.WriteAllText(F, "igual")
        Next
        ' Mono reads a file's creation time from its last write.
        File.SetCreationTime(Vieja, Date.Now.AddDays(-2))
        ' Vieja is set two days back by both times; Otra is just as old but does not match *.tmp.
        File.SetLastWriteTime(Vieja, Date.Now.AddDays(-2))
        File.SetLastWriteTime(Otra, Date.Now.AddDays(-2))
        Assert.True(cUtilTmpFiles.isTheSameFile_Aprox(Vieja, Nueva))
        Assert.Equal(cUtilTmpFiles.checkMD5(Vieja), cUtilTmpFiles.checkMD5(Nueva))
        File.WriteAllText(Nueva, "otra!")
        Assert.False(cUtilTmpFiles.isTheSameFile_Aprox(Vieja, Nueva))

        ' Only vieja.tmp is both old and matching *.tmp, so it alone is deleted; nueva.tmp is
        ' recent and otra.txt fails the pattern.
        cUtilTmpFiles.BorrarFicherosAntiguos(Carpeta, "24", "*.tmp")
        Assert.Equal({"nueva.tmp", "otra.txt"}, Directory.GetFiles(Carpeta).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F))
        Directory.Delete(Carpeta, True)
    End Sub

    <Fact>
    Public Sub MethodsCalledByName()
        ' The test assembly's own path lets ExecuteFuncDllNet find the class and method by name.
        Dim Dll As String = GetType(cUtilCadena).Assembly.Location
        Assert.Equal("abc", cDll.ExecuteFuncDllNet(Dll, "cUtilCadena", "Truncar", "abcdef", 3))
        ' An unknown class gives Nothing instead of an exception.
        Assert.Null(cDll.ExecuteFuncDllNet(Dll, "NoExiste", "Truncar", "abcdef", 3))
        ' "Comunes.Prueba" reaches ComPrueba through its ProgId attribute; the next call finds
        ' ComPorNombre by full type name, with arguments passed as an Object array.
        Assert.Equal(14, cDll.ExecuteFuncDllCom("Comunes.Prueba", "Doble", New Object() {7}))
        Assert.Equal("a-b", cDll.ExecuteFuncDllCom(GetType(ComPorNombre).FullName, "Une", New Object() {"a", "b"}))
        Assert.Null(cDll.ExecuteFuncDllCom("Comunes.NoExiste", "Doble", New Object() {7}))
    End Sub

    <Fact>
    Public Sub AShellCommandThroughCmd()
        ' stubs/cmd stands in for cmd.exe; its folder goes on PATH.
        Dim Stub As String = AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "Comunes.Tests"), Path.Combine("stubs", "cmd"))
        ' Prepending the stub folder puts it ahead of every other PATH entry, so it is found
        ' first.
        Environment.SetEnvironmentVariable("PATH", Stub & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim Respuesta As String = Nothing, MensajeError As String = Nothing
        ' The pipe runs inside the command; standard output keeps its trailing line feed and the
        ' error text comes back empty.
        Assert.True(cUtilcommand.Run("echo hola | tr a-z A-Z", Respuesta, MensajeError))
        Assert.Equal("HOLA" & vbLf, Respuesta)
        Assert.Equal("", MensajeError)
        ' More error output than a pipe holds must not stop the command.
        Dim Corre As Task(Of Boolean) = Task.Run(Function() cUtilcommand.Run("head -c 300000 /dev/zero >&2; echo fin", Respuesta, MensajeError))
        ' Running in a task with a 30 second wait makes a blocked command fail the test instead of
        ' hanging it.
        Assert.True(Corre.Wait(30000) AndAlso Corre.Result)
        Assert.Equal("fin" & vbLf, Respuesta)
    End Sub

End Class

''' <summary>
''' Classes that CreateObject finds, by ProgId and by full name.
''' </summary>
<Runtime.InteropServices.ProgId("Comunes.Prueba")>
Public Class ComPrueba
    Public Function Doble(ByVal N As Integer) As Integer
        Return N * 2
    End Function
End Class

''' <summary>
''' Without a ProgId, this class is found only through its full type name.
''' </summary>
Public Class ComPorNombre
    Public Function Une(ByVal A As String, ByVal B As String) As String
        Return A & "-" & B
    End Function
End Class
