' Checks a 20-character bank account code by recomputing its two check digits, and splits the
' stored text into bank, branch, check and account parts by position. Each constructor stores the
' text as given and records the validation result once, so EsValido never recomputes it. The part
' properties return shorter or empty pieces when the text is too short.
Option Strict Off
Option Explicit On 
<Serializable()> Public Class cCCC

    Protected pValor As String
    ''' <summary>
    ''' Weights applied to the ten digits by position; both check digits use the same table.
    ''' </summary>
    Private Shared pPesos() As Integer = {1, 2, 4, 8, 5, 10, 9, 7, 3, 6}
    Protected pEsValido As Boolean = False

    Protected Sub New()

    End Sub

    Public Sub New(ByVal Documento As String)
        pValor = Documento
        pEsValido = CCCValido(pValor)
    End Sub

    Public Overrides Function ToString() As String
        Return pValor
    End Function

    Public ReadOnly Property EsValido() As Boolean
        Get
            Return pEsValido
        End Get
    End Property

    Public Shared Function ObtenerDigito(ByVal Valor As String) As String
        Valor = Valor.Trim
        Dim Suma As Integer = 0
        For cont As Integer = 0 To 9
            ' Expects at least ten characters after Trim, or Chars throws; a non-digit character
            ' counts as 0 through Val.
            Suma += Val(Valor.Chars(cont)) * pPesos(cont)
        Next
        Suma = 11 - (Suma Mod 11)
        ' Folds the 11-minus-remainder result into one digit: remainder 0 gives 11 and then 0,
        ' remainder 1 gives 10 and then 1, remainder 4 gives 7.
        Suma = IIf(Suma = 11, 0, IIf(Suma = 10, 1, Suma))
        Return Suma.ToString
    End Function

    Public Shared Function CCCValido(ByVal Valor As String) As Boolean
        Valor = Valor.Trim
        If Valor.Length <> 20 Then Return False
        Dim wBanco As String = Valor.Substring(0, 8)
        Dim wControlBanco As String = Valor.Substring(8, 1)
        Dim wControlCuenta As String = Valor.Substring(9, 1)
        Dim wCuenta As String = Valor.Substring(10, 10)

        ' The eight bank and branch digits are padded to ten with "00" so one routine serves both
        ' parts; character 8 checks them and character 9 checks the account.
        Return ObtenerDigito(wCuenta) = wControlCuenta And ObtenerDigito("00" + wBanco) = wControlBanco
    End Function

    Public ReadOnly Property Banco() As String
        Get
            If pValor.Length >= 4 Then Return pValor.Substring(0, 4)
            Return pValor
        End Get
    End Property

    Public ReadOnly Property Sucursal() As String
        Get
            If pValor.Length >= 8 Then
                Return pValor.Substring(4, 4)
            ElseIf pValor.Length > 4 Then
                Return pValor.Substring(4, pValor.Length - 4)
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property DC() As String
        Get
            If pValor.Length >= 10 Then
                Return pValor.Substring(8, 2)
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property NumCta() As String
        Get
            If pValor.Length >= 20 Then
                Return pValor.Substring(10, 10)
            Else
                Return ""
            End If
        End Get
    End Property
End Class

<Serializable()> Public Class cCCCCorto
    Inherits cCCC

    Public Sub New(ByVal Documento As String)
        pValor = Documento
        pEsValido = cCCC.CCCValido(pValor)
    End Sub

End Class
