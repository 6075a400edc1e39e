<Serializable()> _
Public Class cNIF

#Region " Atributos protegidos "
    Protected pValor As String
    Protected pEsValido As Boolean = False
    ''' <summary>
    ''' Letters indexed by the number Mod 23.
    ''' </summary>
    Protected Const TablaLetras As String = "TRWAGMYFPDXBNJZSQVHLCKE"
#End Region

#Region " Constructor "
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' CONSRUCTOR
    ''' </summary>    
    ''' <remarks>El origen de los datos es absolutamente indiferente</remarks>
    Public Sub New(ByVal Documento As String)
        ' Invalid input keeps the upper-cased, trimmed text, and EsValido stays False.
        Me.pValor = Documento.ToUpper.Trim()
        If NIFValido(Me.pValor) Then
            pEsValido = True
            ' Blanks before the letter go, as NIFValido trims them, so the number has at most 8
            ' digits and the padding length is never negative. Example: 1234567 L becomes 01234567L.
            pValor = pValor.Substring(0, pValor.Length - 1).Trim & pValor.Substring(pValor.Length - 1)
            pValor = "000000000".Substring(0, 9 - pValor.Length) & pValor
        End If
    End Sub
#End Region

#Region " Metodos publicos "

    ''' <summary>
    ''' Devuelve el dato formateado
    ''' </summary>
    ''' <returns></returns>    
    Public Overrides Function ToString() As String
        Return pValor
    End Function
#End Region

#Region " Propiedades "
    Public ReadOnly Property EsValido() As Boolean
        Get
            Return Me.pEsValido
        End Get
    End Property
#End Region

#Region " Metodos estaticos "

    ''' <summary>
    ''' Devuelve la letra que le corresponde al DNI
    ''' </summary>    
    ''' <remarks>Es importante fijarse que no sirve para ver si un NIF/NIE es válido!</remarks>
    Public Shared Function CalculaLetraNIF(ByVal Dni As Long) As String
        Try
            ' Numbers below 23 get an empty string, so NIFValido rejects them.
            If Dni < 23 Then Return ""

            ' Example: 12345678 Mod 23 = 14, the fifteenth letter of TablaLetras.
            Dim indice As Long = Dni Mod 23

            Return TablaLetras.Substring(CType(indice, Integer), 1)
        Catch ex As Exception
            'Nunca deberia pasar para valores de dni enteros y positivos
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Verificamos si el NIF es correcto comparando su letra con la que le corresponde.
    ''' </summary>
    ''' <param name="Documento">NIF a verificar</param>
    Public Shared Function NIFValido(ByVal Documento As String) As Boolean
        If Documento Is Nothing Then Return False

        Documento = Documento.ToUpper.Trim()

        If Documento.Length = 0 Then Return False

        ' A single character leaves an empty number, which IsNumeric rejects.
        Dim _number As String = Documento.Substring(0, Documento.Length - 1).Trim
        Dim _letter As String = Documento.Substring(Documento.Length - 1, 1)

        'Los NIFs no tienen más de 8 números 
        If _number.Length > 8 Then Return False

        'Comprueba que el número sea realmente numérico 
        If Not IsNumeric(_number) Then Return False

        ' The letter must match in upper case, which the ToUpper above ensures.
        If CalculaLetraNIF(Val(_number)) <> _letter Then Return False

        Return True
    End Function

#End Region
End Class
