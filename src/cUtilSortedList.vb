''' <summary>
''' Adds the trimmed first column of each remaining cSelect_ row to a sorted list as both key and
''' value, with nulls as empty strings, and skips repeats. A Nothing list is replaced by a new one.
''' </summary>
Public Class cUtilSortedList

    Public Shared Function GetListFromSelect(ByVal sel As cSelect_, ByVal L As SortedList(Of String, String)) As SortedList(Of String, String)
        If L Is Nothing Then L = New SortedList(Of String, String)

        While Not sel.EOF
            Dim Valor As String
            Valor = CType(IIf(sel.CampoIsNull(0), String.Empty, sel.CampoSiExiste(0, String.Empty)), String)
            Valor = Valor.Trim

            If Not L.ContainsValue(Valor) Then
                L.Add(Valor, Valor)
            End If

            sel.MoveNext()
        End While

        Return L
    End Function
End Class
