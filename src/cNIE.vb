''' <summary>
''' Checks a document that starts with X by removing the X and applying the inherited NIF letter
''' check. When it is valid, the constructor keeps the text minus its final letter, left-padded with
''' zeros to nine characters.
''' </summary>
<Serializable()> _
Public Class cNIE
    Inherits cNIF


    ''' <summary>
    ''' CONSRUCTOR
    ''' </summary>    
    ''' <remarks>El origen de los datos es absolutamente indiferente</remarks>
    Public Sub New(ByVal Documento As String)
        MyBase.pValor = Documento.ToUpper.Trim()
        If NIEValido(pValor) Then
            pEsValido = True

            Dim _temp As String = pValor.Substring(0, pValor.Length - 1).Trim
            ' Example: X1234567L keeps X1234567, which is padded to 0X1234567.
            pValor = "000000000".Substring(0, 9 - _temp.Length) & _temp
        End If
    End Sub

    Public Shared Function NIEValido(ByVal Documento As String) As Boolean
        If Documento Is Nothing Then Return False

        Documento = Documento.ToUpper.Trim()

        'Debe de tener mas de 1 letra
        If Documento.Length <= 2 Then Return False

        Dim _number As String = Documento.Substring(1, Documento.Length - 1).Trim

        If Documento.Substring(0, 1) <> "X" Then Return False

        Return NIFValido(_number)
    End Function

End Class
