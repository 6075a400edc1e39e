''' <summary>
''' Spanish identity documents and bank account codes.
''' </summary>
Public Class IdentidadTests

    <Fact>
    Public Sub NifAndNieAreCheckedAndNormalised()
        ' The check letter must match the eight digits, so 12345678 takes Z and the same digits
        ' with A fail.
        Assert.True(New cNIF("12345678Z").EsValido)
        Assert.False(New cNIF("12345678A").EsValido)
        ' Seven digits are padded to eight, and spaces and lower case are normalised, so "
        ' 1234567l " becomes "01234567L".
        Dim Corto As New cNIF(" 1234567l ")
        Assert.True(Corto.EsValido)
        Assert.Equal("01234567L", Corto.ToString)
        Assert.Equal("12345678Z", New cNIF("12345678 z").ToString)
        Assert.Equal("", cNIF.CalculaLetraNIF(22))
        ' Nine digits or Nothing are rejected rather than throwing.
        Assert.False(cNIF.NIFValido("123456789Z"))
        Assert.False(cNIF.NIFValido(Nothing))

        ' The NIE prints as "0X1234567". Its check letter must fit the leading letter, so Y with
        ' the same digits and L fails.
        Dim Nie As New cNIE("x1234567l")
        Assert.True(Nie.EsValido)
        Assert.Equal("0X1234567", Nie.ToString)
        Assert.False(cNIE.NIEValido("Y1234567L"))
    End Sub

    ''' <summary>
    ''' The cases cover a wrong control digit, an unknown first letter, and non-digits in the body,
    ''' each of which fails. P and Q take a letter as control.
    ''' </summary>
    <Theory>
    <InlineData("B12345674", True)>
    <InlineData("p1234567d", True)>
    <InlineData("B12345675", False)>
    <InlineData("Z12345674", False)>
    <InlineData("B1234.674", False)>
    <InlineData("B 1234564", False)>
    <InlineData("Q1234567D", True)>
    Public Sub CifControlCharacter(ByVal Documento As String, ByVal Valido As Boolean)
        Assert.Equal(Valido, New cCIF(Documento).EsValido)
    End Sub

    <Fact>
    Public Sub BankAccountCodeIsCheckedAndSplit()
        ' The twenty digits split into bank 2100, branch 0418, check digits 45 and account
        ' 0200051332. Changing the check digits to 46 fails.
        Dim Ccc As New cCCC("21000418450200051332")
        Assert.True(Ccc.EsValido)
        Assert.Equal({"2100", "0418", "45", "0200051332"}, {Ccc.Banco, Ccc.Sucursal, Ccc.DC, Ccc.NumCta})
        Assert.False(New cCCC("21000418460200051332").EsValido)
        ' The short class still needs all twenty digits. Ten digits are rejected.
        Assert.False(New cCCCCorto("2100041845").EsValido)
        Assert.True(New cCCCCorto("21000418450200051332").EsValido)
        Assert.Equal("8", cCCC.ObtenerDigito("0000000025"))
    End Sub

End Class
