Imports _UtilCr

Public Class CryptoTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheText()
        ' Decrypt must get the same arguments as Encrypt. A wrong password returns Nothing and
        ' fills the ByRef message.
        Dim Cifrado As String = cUtilCrypto.Encrypt("Hola, señor", "clave", "sal-de-prueba", 2, "0123456789abcdef", cUtilCr.KeysizeValue.Bits256)
        Assert.NotEqual("Hola, señor", Cifrado)
        Assert.Equal("Hola, señor", cUtilCrypto.Decrypt(Cifrado, "clave", "sal-de-prueba", 2, "0123456789abcdef", cUtilCr.KeysizeValue.Bits256))
        Dim Mensaje As String = ""
        Assert.Null(cUtilCrypto.Decrypt(Cifrado, "otra", "sal-de-prueba", 2, "0123456789abcdef", cUtilCr.KeysizeValue.Bits256, Mensaje))
        Assert.NotEqual("", Mensaje)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("Año 2024: 100 €")>
    Public Sub FastEncryptIsAsciiAndComesBack(ByVal Texto As String)
        ' The output uses only Base64 characters, for empty text and non-ASCII text alike.
        Dim Cifrado As String = cUtilCrypto.FastEncrypt(Texto, "k")
        Assert.Matches("^[A-Za-z0-9+/=]+$", Cifrado)
        Assert.Equal(Texto, cUtilCrypto.FastDecrypt(Cifrado, "k"))
    End Sub

    <Fact>
    Public Sub OfuscaIsDigitsThatDesOfuscaReads()
        ' The output is groups of five digits. Input of another length decodes to "", and Nothing
        ' encodes to "".
        Dim Oculto As String = cUtilCrypto.Ofusca("Hola")
        Assert.Matches("^(\d{5})+$", Oculto)
        Assert.Equal("Hola", cUtilCrypto.DesOfusca(Oculto))
        Assert.Equal("", cUtilCrypto.DesOfusca("1234"))
        Assert.Equal("", cUtilCrypto.Ofusca(Nothing))
    End Sub

    <Fact>
    Public Sub Sha256HashIsLowercaseHex()
        Assert.Equal("b221d9dbb083a7f33428d7c2a3c3198ae925614d70210e28716ccaa7cd4ddb79", cUtilCrypto.sha256_hash("hola"))
    End Sub

    <Fact>
    Public Sub EachOfuscatorLayerIsUndone()
        ' OfDo1 writes each character as % followed by a number, and empty text stays empty.
        Assert.Equal("%66%101%79%123", cOfuscator.OfDo1("Ab a"))
        Assert.Equal("Ab a", cOfuscator.OfUnDo1(cOfuscator.OfDo1("Ab a")))
        Assert.Equal("", cOfuscator.OfDo1(""))
        Assert.Equal("texto", cOfuscator.OfUnDo2(cOfuscator.OfDo2("texto", "k"), "k"))
    End Sub

    <Fact>
    Public Sub OfDo3IsUndoneByOfUnDo3()
        ' The plain text must not survive anywhere in the output.
        Dim Oculto As String = cOfuscator.OfDo3("secreto 42", "clave")
        Assert.DoesNotContain("secreto", Oculto)
        Assert.Equal("secreto 42", cOfuscator.OfUnDo3(Oculto, "clave"))
    End Sub

End Class
