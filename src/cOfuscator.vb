''' <summary>
''' Provides three reversible string encodings. The first writes each character as '%' plus its code
''' point raised by a position offset from STR. The second passes the string and key to cUtilCrypto
''' with an empty third argument. The third chains both, so its decoder must run them in reverse
''' order.
''' </summary>
Public Class cOfuscator


    Const STR As String = "1,2,45,23,12,7,9,13,8,3"

    Public Shared Function OfDo1(ByVal cadena As String) As String
        Dim i As Integer
        Dim temp As Object
        Dim caracteres As Char()
        Dim array_sings As String()

        Dim strOut As String = ""

        If cUtilCadena.IsNull(cadena) Then Return ""

        'cargamos array_sings con las posiciones
        array_sings = STR.Split(",")

        caracteres = cadena.ToCharArray()
        For i = 0 To caracteres.Length - 1
            ' Example: 'A' (65) at position 0 gives %66 (65+0+1); at position 1 the added offset
            ' is 1+2=3, and the offsets repeat every ten characters.
            temp = AscW(caracteres(i)) + (i Mod 10) + Val(array_sings(i Mod 10))
            strOut = strOut + "%" + temp.ToString()
        Next

        Return strOut
    End Function

    Public Shared Function OfUnDo1(ByVal cadena As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim temp As String = ""
        Dim strOut As String = ""
        Dim array_sings As String()
        Dim array_num As String()

        If cUtilCadena.IsNull(cadena) Then Return ""

        array_sings = STR.Split(",")

        array_num = cadena.Split("%")

        ' Starts at 1 because the text before the first '%' is empty.
        For i = 1 To array_num.Length - 1
            temp = array_num(i)
            j = CInt((Val(temp)))
            strOut += ChrW(CInt(j - (((i - 1) Mod 10) + Val(array_sings((i - 1) Mod 10)))))
        Next

        Return strOut
    End Function

    Public Shared Function OfDo2(ByVal cadena As String, ByVal Clave As String) As String
        Return cUtilCrypto.FastEncrypt(cadena, Clave, "")
    End Function

    Public Shared Function OfUnDo2(ByVal cadena As String, ByVal clave As String) As String
        Return cUtilCrypto.FastDecrypt(cadena, clave, "")
    End Function

    Public Shared Function OfDo3(ByVal cadena As String, ByVal Clave As String) As String
        Return OfDo2(OfDo1(cadena), Clave)
    End Function

    Public Shared Function OfUnDo3(ByVal cadena As String, ByVal clave As String) As String
        Return OfUnDo1(OfUnDo2(cadena, clave))
    End Function

End Class
