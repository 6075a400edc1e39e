''' <summary>
''' Returns the text after the last occurrence of a one-character separator, compared
''' case-insensitively, or the whole text when none is found; a longer separator never matches.
''' </summary>
<Serializable()> Public Class StringTuning

    Private pString As String

    Public Sub New(ByVal s As String)
        pString = s
    End Sub

    Public Function CortarPorElFinal(ByVal Separador As String) As String
        Dim i As Integer

        i = Len(pString)
        Do While i > 0
            If LCase(Separador) = LCase(Mid$(pString, i, 1)) Then
                Exit Do
            Else
                i = i - 1
            End If
        Loop

        Return (IIf(i = 0, pString, Mid$(pString, i + 1)))
    End Function

End Class
