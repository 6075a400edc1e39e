' Checks a nine-character tax identifier made of a leading letter, seven digits and a check
' character. The constructor upper-cases and trims its input before validating, so CIFValido sees
' a normalised value. A Nothing input leaves the value empty and invalid.
Option Strict Off
Option Explicit On 


<Serializable()> Public Class cCIF

    Protected Const TablaLetras As String = "ABCDEFGHPQSKLMX"
    Protected pValor As String = ""
    Protected pTipoSociedad As eTipoSociedad = eTipoSociedad.Error_O_SinDefinir
    Protected pEsValido As Boolean = False

    Public Sub New(ByVal Documento As String)
        If Not Documento Is Nothing Then
            pValor = Documento.ToUpper.Trim
            If CIFValido(pValor) Then
                pEsValido = True
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return pValor
    End Function

    Public ReadOnly Property EsValido() As Boolean
        Get
            Return pEsValido
        End Get
    End Property

    Public Shared Function CIFValido(ByVal Documento As String) As Boolean
        If Documento.Trim.Length <> 9 Then
            Return False
        End If
        ' Separators become X so that IsNumeric, which can accept signs and separators, rejects
        ' them.
        Dim Numero As String = Documento.Substring(1, 7).Trim.Replace(".", "X").Replace(",", "X").Replace("+", "X").Replace("-", "X")
        Dim Letra As String = Documento.Substring(0, 1)
        Dim DC As String = Documento.Substring(8, 1)
        If TablaLetras.IndexOf(Letra) < 0 Then
            Return False
        End If
        ' A blank at either end of the seven digits leaves fewer than seven after Trim.
        If Numero.Length <> 7 OrElse Not IsNumeric(Numero) Then
            Return False
        End If
        ' Digits at positions 1, 3 and 5 are added as they are. The loop doubles those at 0, 2, 4
        ' and 6 and adds the digits of each product. For 1234567 this gives 2+4+6 = 12, then 2, 6,
        ' 10→1 and 14→5, which add 14, for a total of 26.
        Dim Sumatorio As Integer = Val(Numero.Substring(1, 1)) + Val(Numero.Substring(3, 1)) + Val(Numero.Substring(5, 1))
        For cont As Integer = 0 To 3
            Dim Parcialsumatorio As Integer = Val(Numero.Substring(cont * 2, 1)) * 2
            Parcialsumatorio = Int(Parcialsumatorio / 10) + (Parcialsumatorio Mod 10)
            Sumatorio += Parcialsumatorio
        Next
        Dim Res As String
        ' X, P, Q and S take a letter from A to J. A total of 26 gives 10 - 6 = 4, so "D". Other
        ' letters take the digit "4".
        If Letra = "X" Or Letra = "P" Or Letra = "Q" Or Letra = "S" Then
            Res = Chr(64 + (10 - (Sumatorio Mod 10)))
        Else
            ' The outer Mod 10 turns a total ending in 0 into the digit 0 rather than 10; in the
            ' letter branch the same total gives Chr(74), "J".
            Res = ((10 - (Sumatorio Mod 10)) Mod 10).ToString
        End If
        Return Res = DC
    End Function

    ''' <summary>
    ''' Members follow the order of TablaLetras, so a letter's position there plus one equals its
    ''' member's value; for example, P at position 8 gives 9.
    ''' </summary>
    Public Enum eTipoSociedad
        Error_O_SinDefinir = 0
        A_SociedadesAnonimas = 1
        B_SociedadesResponsabilidadLimitada
        C_SociedadesColectivas
        D_SociedadesComanditarias
        E_ComunidadesDeBienes
        F_SociedadesCooperativas
        G_AsociacionesYOtrosTiposNoDefinidos
        H_ComunidadesDePropietarios
        P_CorporacionesLocales
        Q_OrganismosAutonomos
        S_OrganosDeLaAdministracion
        K_CompatibilidadFormatosAntiguos
        L_CompatibilidadFormatosAntiguos
        M_CompatibilidadFormatosAntiguos
        X_Extranjeros
    End Enum

End Class
