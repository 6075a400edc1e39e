Imports System.Security.Cryptography
Imports System.Text

Namespace Global._UtilCr

    ''' <summary>
    ''' Symmetric encryption of text to Base64 with the framework's AES. Encrypt derives its key from
    ''' the password, salt and iterations (PBKDF2) and takes the IV from InitialVector, which must
    ''' give 16 ASCII bytes; FastEncrypt derives key and IV from the password alone, with one hash
    ''' each. A failure returns Nothing and leaves its message in the ByRef argument.
    ''' </summary>
    Public Class cUtilCr

        Public Enum KeysizeValue
            Bits128 = 128
            Bits192 = 192
            Bits256 = 256
        End Enum

        Public Shared Function Encrypt(ByVal Text As String, ByVal Password As String, ByVal SaltValue As String, ByVal PasswordIterations As Integer,
                                       ByVal InitialVector As String, ByVal KeySize As KeysizeValue, ByRef MsjError As String) As String
            Try
                Dim Datos() As Byte = Transform(Encoding.UTF8.GetBytes(Text), Key(Password, SaltValue, PasswordIterations, KeySize), Encoding.ASCII.GetBytes(InitialVector), True)
                Return Convert.ToBase64String(Datos)
            Catch ex As Exception
                MsjError = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Function Decrypt(ByVal Text As String, ByVal Password As String, ByVal SaltValue As String, ByVal PasswordIterations As Integer,
                                       ByVal InitialVector As String, ByVal KeySize As KeysizeValue, ByRef MsjError As String) As String
            Try
                Dim Datos() As Byte = Transform(Convert.FromBase64String(Text), Key(Password, SaltValue, PasswordIterations, KeySize), Encoding.ASCII.GetBytes(InitialVector), False)
                Return Encoding.UTF8.GetString(Datos)
            Catch ex As Exception
                MsjError = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Function FastEncrypt(ByVal Text As String, ByVal Password As String, ByRef Mensaje As String) As String
            Try
                Return Convert.ToBase64String(FastTransform(Encoding.UTF8.GetBytes(Text), Password, True))
            Catch ex As Exception
                Mensaje = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Function FastDecrypt(ByVal Text As String, ByVal Password As String, ByRef Mensaje As String) As String
            Try
                Return Encoding.UTF8.GetString(FastTransform(Convert.FromBase64String(Text), Password, False))
            Catch ex As Exception
                Mensaje = ex.Message
                Return Nothing
            End Try
        End Function

        Private Shared Function Key(ByVal Password As String, ByVal SaltValue As String, ByVal PasswordIterations As Integer, ByVal KeySize As KeysizeValue) As Byte()
            Using Derivador As New Rfc2898DeriveBytes(Password, Encoding.UTF8.GetBytes(SaltValue), PasswordIterations)
                Return Derivador.GetBytes(KeySize \ 8)
            End Using
        End Function

        Private Shared Function FastTransform(ByVal Datos() As Byte, ByVal Password As String, ByVal Cifrar As Boolean) As Byte()
            Dim Clave() As Byte = Encoding.UTF8.GetBytes(Password)
            Return Transform(Datos, SHA256.Create().ComputeHash(Clave), MD5.Create().ComputeHash(Clave), Cifrar)
        End Function

        Private Shared Function Transform(ByVal Datos() As Byte, ByVal Clave() As Byte, ByVal IV() As Byte, ByVal Cifrar As Boolean) As Byte()
            Using Algoritmo As Aes = Aes.Create()
                Using Transformador As ICryptoTransform = If(Cifrar, Algoritmo.CreateEncryptor(Clave, IV), Algoritmo.CreateDecryptor(Clave, IV))
                    Return Transformador.TransformFinalBlock(Datos, 0, Datos.Length)
                End Using
            End Using
        End Function

    End Class

End Namespace
