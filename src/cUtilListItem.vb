''' <summary>
''' Holds a name and an id; ToString returns only the name.
''' </summary>
Public Class cUtilListItem

    Public Nombre As String = String.Empty
    Public Id As String = String.Empty

    Public Overrides Function ToString() As String
        Return Nombre
    End Function

End Class
