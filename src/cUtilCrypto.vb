' Wraps the encryption helpers of cUtilCr, catching errors only for Encrypt and Decrypt, and adds
' a reversible text encoding plus a SHA-256 hex digest. Ofusca runs FastEncrypt with a fixed
' password and writes each resulting character as a five-digit decimal code. DesOfusca reads those
' codes back and calls FastDecrypt with the same password, so the two must keep matching passwords
' and widths.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports _UtilCr
Imports _UtilCr.cUtilCr


Public Class cUtilCrypto

    Public Shared Function Encrypt(ByVal PlainText As String _
            , ByVal Password As String, ByVal SaltValue As String, ByVal PasswordIterations As Integer _
            , ByVal InitialVector As String, ByVal KeySize As KeysizeValue _
            , Optional ByRef MsjError As String = "" _
            ) As String
        Try
            ' Any exception becomes Nothing, with its message in MsjError, so callers must check
            ' both the result and MsjError.
            Return cUtilCr.Encrypt(PlainText, Password, SaltValue, PasswordIterations, InitialVector, KeySize, MsjError)
        Catch ex As Exception
            MsjError = ex.Message
            Return Nothing
        End Try

    End Function


    Public Shared Function Decrypt(ByVal PlainText As String _
            , ByVal Password As String, ByVal SaltValue As String, ByVal PasswordIterations As Integer _
            , ByVal InitialVector As String, ByVal KeySize As KeysizeValue _
            , Optional ByRef MsjError As String = "" _
            ) As String
        Try
            Return cUtilCr.Decrypt(PlainText, Password, SaltValue, PasswordIterations, InitialVector, KeySize, MsjError)
        Catch ex As Exception
            MsjError = ex.Message
            Return Nothing
        End Try

    End Function

    Public Shared Function FastEncrypt(ByVal Cadena As String, ByVal Password As String _
                                       , Optional ByRef Mensaje As String = "") As String
        ' Unlike Encrypt, exceptions from cUtilCr are not caught here and reach the caller.
        Return cUtilCr.FastEncrypt(Cadena, Password, Mensaje)
    End Function

    Public Shared Function FastDecrypt(ByVal Cadena As String, ByVal Password As String _
                                       , Optional ByRef Mensaje As String = "") As String
        Return cUtilCr.FastDecrypt(Cadena, Password, Mensaje)
    End Function

    Public Shared Function Ofusca(ByVal Cadena As String)
        Dim Salida

        Salida = ""

        ' A null input gives an empty string.
        If Cadena Is Nothing Then
            Salida = ""
        Else
            'SACAR 5 POSICIONES POR CARACTER
            Cadena = FastEncrypt(Cadena, "ofusca")

            For i = 0 To Cadena.Length - 1

                Dim Valor = Convert.ToInt16(Cadena(i))
                Dim temp = Valor.ToString()
                ' Each character's code is left-padded to five digits, e.g. code 65 becomes
                ' "00065".
                Salida = Salida & ("00000".Substring(0, 5 - temp.Length)) & Valor.ToString()
            Next

        End If
        Ofusca = Salida
    End Function

    Public Shared Function DesOfusca(ByVal Cadena As String)
        Dim Salida

        Salida = ""
        If Cadena Is Nothing Then
            Salida = ""
        Else
            ' The digits are read back into the FastEncrypt output, which is then decrypted. The
            ' length must be a multiple of 5, or the result is "". Groups that are not numeric
            ' are skipped.
            If Cadena.Length Mod 5 > 0 Then
                Return ""
            Else

                ' Length / 5 is exact here because the length is a multiple of 5; "0006500066"
                ' gives the codes 65 and 66.
                For i As Integer = 0 To (Cadena.Length / 5) - 1
                    Dim aux = Cadena.Substring(5 * i, 5)
                    If IsNumeric(aux) Then
                        Salida = Salida & Convert.ToChar(CInt(Val(aux)))
                    End If
                Next
                Salida = FastDecrypt(Salida, "ofusca")
            End If
        End If
        DesOfusca = Salida
    End Function

    Public Shared Function sha256_hash(ByVal Cadena As String)
        Dim sb As StringBuilder = New StringBuilder()
        Using hasher As SHA256 = SHA256.Create()
            Dim enc As Encoding = Encoding.UTF8
            ' The text is hashed as UTF-8 and written as lowercase hex, two digits per byte, so
            ' the result always has 64 characters.
            Dim result As Byte() = hasher.ComputeHash(enc.GetBytes(Cadena))

            For Each b As Byte In result
                sb.Append(b.ToString("x2"))
            Next
        End Using
        Return sb.ToString()
    End Function

End Class
