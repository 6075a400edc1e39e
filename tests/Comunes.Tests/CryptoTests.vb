Imports _UtilCr

Public Class CryptoTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheText()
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
        Dim Cifrado As String = cUtilCrypto.FastEncrypt(Texto, "k")
        Assert.Matches("^[A-Za-z0-9+/=]+$", Cifrado)
        Assert.Equal(Texto, cUtilCrypto.FastDecrypt(Cifrado, "k"))
    End Sub

    <Fact>
    Public Sub OfDo3IsUndoneByOfUnDo3()
        Dim Oculto As String = cOfuscator.OfDo3("secreto 42", "clave")
        Assert.DoesNotContain("secreto", Oculto)
        Assert.Equal("secreto 42", cOfuscator.OfUnDo3(Oculto, "clave"))
    End Sub

End Class
