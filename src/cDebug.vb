' Records debug items in time order and caps how many are kept. cDebugBd files each CDebugItem
' under a key built from the item's creation time, so the sorted dictionary yields the oldest
' first. Add trims the oldest entries once LimiteRazonable is passed, and Extract takes out the
' oldest. Pause clears everything and stops storing until Continuar is called.
Option Explicit On

<Serializable()> Public Class cDebugBd
    Private Lista As New SortedDictionary(Of String, CDebugItem)
    Private LastKey As String = String.Empty
    Private cont As Integer = 0
    Public LimiteRazonable As Integer = 500
    Public Pausado As Boolean = False

    Public Sub New(aLimite As Integer)
        LimiteRazonable = aLimite
    End Sub

    Public Function Add(ByVal Cadena As String, Tipo As CDebugItem.eTipoCodigo, info As String) As CDebugItem
        Return Add(Cadena, Tipo, info, String.Empty)
    End Function
    Public Function Add(ByVal Cadena As String, Tipo As CDebugItem.eTipoCodigo, info As String, AdicionaInfo2Debug As String) As CDebugItem
        Dim dit As New CDebugItem
        dit.Tipo = Tipo
        dit.Info = info
        dit.AdicionaInfo2Debug = AdicionaInfo2Debug
        ' While paused, the item is still built and returned but not stored, and its SQl stays
        ' unset.
        If Pausado Then Return dit
        Dim Key = dit.FHora.ToString("yyyyMMddHHmmssfff")
        dit.SQl = Cadena
        ' Items created in the same millisecond get a counter suffix so keys stay unique. The
        ' first item keeps the bare key; the suffix has a fixed width so that it sorts in order.
        If LastKey = Key Then
            ' The second item in the same millisecond gets the suffix 0000000000, the third
            ' 0000000001; the bare key sorts before both because it is their prefix.
            Key &= cont.ToString("D10")
            cont += 1
        Else
            LastKey = Key
            cont = 0
        End If
        Lista.Add(Key, dit)
        ' With the limit at 500, the 501st item makes the excess 1, so only the single oldest
        ' entry is removed.
        If Lista.Count > LimiteRazonable Then Clear(Lista.Count - LimiteRazonable)
        Return dit
    End Function
    Public Sub Clear()
        Me.Lista.Clear()
    End Sub
    Public Sub Clear(Num As Integer)
        ' Keys are copied to a list first because removing from the dictionary while enumerating
        ' its own Keys would throw. Removal happens before the count check, so a Num of 0 or less
        ' still removes the first key.
        For Each item In New List(Of String)(Lista.Keys)
            Lista.Remove(item)
            Num -= 1
            If Num <= 0 Then Return
        Next
    End Sub
    Public Function Extract() As CDebugItem
        For Each item In Lista.Keys
            Dim res As CDebugItem = Lista.Item(item)
            ' Returning right after Remove means the enumerator is never advanced over the changed
            ' dictionary; an empty list gives Nothing.
            Lista.Remove(item)
            Return res
        Next
        Return Nothing
    End Function
    Public Sub Pause()
        Clear()
        Pausado = True
    End Sub
    Public Sub Continuar()
        Pausado = False
    End Sub
End Class

<Serializable()> Public Class CDebugItem
    Public SQl As String
    Public AdicionaInfo2Debug As String
    Public Err As String = String.Empty
    Public Mseg As Integer = 0
    Public Tipo As eTipoCodigo = eTipoCodigo._Sin_Definir
    Public Info As String = String.Empty
    Public Lenguaje As eTipoLenguaje = eTipoLenguaje._Sin_Definir
    ''' <summary>
    ''' Set when the item is constructed; cDebugBd builds its sort key from this value.
    ''' </summary>
    Public FHora As DateTime = DateTime.Now

    Public ResultadoInfo As String = Nothing

    Public Enum eTipoCodigo
        _Sin_Definir = 0
        Traza = 1
        [Err]
        Aviso
        System ' Mensajes que lanza el sistema
        SistemaOculto ' Mensajes que lanza el sistema, ocultos Only for developers
        Perfilado
        Repositorio ' Mensajes que lanza el Repositorio
        Arbol
        Agenda
        Proceso_Resp_FirmaDeDocumentos
        Formulario
        Tab
        Campo
        Campo_Form
        ED_Subformulario
        ED_Report
        ED_Web
        ED_HTML
        ED_Label
        Calendario
        PrimerVistazo
        WebServiceGeneric
        WebServiceINVOX
        FuncionINVOX
        Diseno
        Diagrama
        ImportarExcel
    End Enum

    Public Enum eTipoLenguaje
        _Sin_Definir = 0
        SQL
        Javascript
    End Enum

End Class
