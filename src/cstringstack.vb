Option Explicit On
Option Strict On

Imports System.Collections.Generic

<Serializable()> _
Public Class cStringStack
    Private Const Separador As String = "|"

    Protected Array() As String = Nothing
    Private Pila As Stack

    Public Sub New(ByVal Cadena As String)
        MyBase.New()
        If Not Cadena Is Nothing AndAlso Cadena <> "" Then
            Array = Cadena.Split(Separador.ToCharArray)
        End If
    End Sub

    Public Overrides Function ToString() As String
        If Array Is Nothing Then Return ""
        Dim str As String = ""
        For i As Integer = 0 To Array.Length - 1
            str = str & _
                  CStr(IIf(i = 0, "", Separador)) & _
                  Array(i)
        Next
        Return str
    End Function

    Public Sub Push(ByRef Str As cStringStackItem)
        ' New entries go in front, so index 0 is always the top. The whole string is re-split, so
        ' an entry containing "|" becomes several entries.
        Dim S As String = Str.ToString & CStr(IIf(Me.ToString = "", "", Separador)) & Me.ToString
        Array = S.Split(Separador.ToCharArray)
    End Sub

    Public Function Pop() As cStringStackItem
        Dim r As cStringStackItem = pPop()
        If r.Omitir = "1" Then
            ' Recurses until it finds an entry whose Omitir is not "1", so omitted entries are
            ' discarded.
            Pop = Pop()
        Else
            Pop = r
        End If
    End Function

    Private Function pPop() As cStringStackItem
        If Array Is Nothing Then Return New cStringStackItem
        If Array.Length = 0 Then Return New cStringStackItem
        pPop = string2cStringStackItem(Array(0))
        Dim str As String = ""
        For i As Integer = 1 To Array.Length - 1
            str = str & _
                  CStr(IIf(i = 1, "", Separador)) & _
                 Array(i)
        Next
        ' Removing the last entry sets Array back to Nothing, the same empty state the constructor
        ' leaves for a null or empty string.
        If str = "" Then
            Array = Nothing
        Else
            Array = str.Split(Separador.ToCharArray)
        End If
    End Function

    Public Function Peek() As cStringStackItem
        If Array Is Nothing Then Return New cStringStackItem
        If Array.Length = 0 Then Return New cStringStackItem
        Return string2cStringStackItem(Array(0))
    End Function

    Public ReadOnly Property ArrayPila() As String()
        Get
            Return Array
        End Get
    End Property

    Default Public ReadOnly Property contains(ByVal aCadena As String) As Boolean
        Get
            If array Is Nothing Then Return False
            If array.Length = 0 Then Return False
            For i As Integer = 0 To array.Length - 1
                ' Matches the whole entry text, both parts and the comma included.
                If aCadena = array(i) Then Return True
            Next
            Return False
        End Get
    End Property

    Public Shared Function string2cStringStackItem(ByVal str As String) As cStringStackItem
        If cUtilCadena.IsNull(str) Then Return New cStringStackItem
        ' An entry is "first,second". Parts after the second are dropped, e.g. "a,b,c" gives
        ' ("a","b").
        Dim i() As String = str.Split(",".ToCharArray)
        If i.Length >= 2 Then
            Return New cStringStackItem(i(0), i(1))
        Else
            If i.Length = 1 Then
                Return New cStringStackItem(i(0), "")
            Else
                Return New cStringStackItem
            End If
        End If
    End Function

End Class
