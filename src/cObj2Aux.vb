Public Class cObj2Aux

#Region "Conversiones de basic"
    ''' <summary>
    ''' Returns False for Nothing, DBNull, blank text and "false" in any case. Numbers go through
    ''' CInt, so 0.4 rounds to 0 and gives False, and values outside Int32 throw OverflowException.
    ''' </summary>
    Public Shared Function Obj2Bool(value As Object) As Boolean
        'Si es nulo retornamos falso
        If value Is Nothing Or value Is System.DBNull.Value Then Return False

        'Si es booleano retornamos su valor
        If TypeOf value Is Boolean Then Return value

        'Si es un número, se asume está a uno
        If IsNumeric(value) Then Return IIf(CInt(value) = 0, False, True)

        Dim valor As String = value.ToString().ToLower().Trim()

        'Si el string está en blanco asumimos que es falso
        If String.IsNullOrEmpty(valor) Then Return False
        If valor = "false" Then Return False

        ' Any other text, such as "no", counts as True.
        Return True
    End Function

#End Region


End Class
