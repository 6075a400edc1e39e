' Pairs a string Value with an optional Omitir text; ToString gives Value alone, or Value, a comma
' and Omitir when cUtilCadena.IsNull does not accept Omitir.
Imports _UtilCr
<Serializable()> Public Class cStringStackItem
	Const Separador = ","
	Public [Value] As String = ""
	Public [Omitir] As String = ""

	Public Sub New()
	End Sub
	Public Sub New(aValue As String)
		Value = aValue
	End Sub
	Public Sub New(aValue As String, aOmitir As String)
		Value = aValue
		Omitir = aOmitir
	End Sub
	Public Overrides Function ToString() As String
		Return Value & IIf(cUtilCadena.IsNull(Omitir), "", Separador & Omitir)
	End Function
End Class
