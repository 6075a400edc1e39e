''' <summary>
''' Plain data holder for one autocomplete entry: label, value and two flags.
''' </summary>
Public Class cAutocomplete_Item
    Public label As String
    Public value As String
    Public active As Boolean
    Public exist As Boolean
End Class
