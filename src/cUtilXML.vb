Option Strict On
Option Explicit On

Imports System
Imports so = System.String
Imports System.Xml

''' <summary>
''' Clase de utilidades para el trabajo con XML
''' </summary>
<Serializable()> _
Public Class cUtilXML

    ''' <summary>
    ''' Devuelve el valor de un atributo de un node XML.
    ''' </summary>
    ''' <param name="aXmlNode">Nodo del que queremos extraer el atributo.</param>
    ''' <param name="NbAtributo">Nombre del atributo a extraer.</param>
    ''' <param name="AltValue">Valor estándard a devolver si el elemento es nulo.</param>
    ''' <returns>Un valor de tipo so</returns>
    ''' <remarks>Devuelve el valor de un atributo de un nodo XML en formato so.
    '''          Si el node es null o el item es null se devuelve AltValue.</remarks>
    Public Shared Function strAttribute(ByRef aXmlNode As XmlNode, ByVal NbAtributo As String, Optional ByVal AltValue As so = "") As so
        If aXmlNode Is Nothing Then Return (AltValue)
        ' The attribute name must match exactly, including case.
        If aXmlNode.Attributes(NbAtributo) Is Nothing Then Return (AltValue)
        Return (aXmlNode.Attributes(NbAtributo).Value)
    End Function

    Public Shared Function BoolAttribute(ByRef aXmlNode As XmlNode, ByVal NbAtributo As String, Optional ByVal AltValue As Boolean = False) As Boolean
        Dim lVal As so

        ' A missing node or attribute becomes an empty string here, so AltValue applies.
        lVal = strAttribute(aXmlNode, NbAtributo).Trim.ToLower
        If cUtilCadena.IsNull(lVal) Then Return (AltValue)
        ' Only these three words give False, after trimming and in any case. Any other
        ' non-empty text, such as "abc", gives True.
        If lVal = "0" Or lVal = "false" Or lVal = "no" Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function IntAttribute(ByRef aXmlNode As XmlNode, ByVal NbAtributo As String, Optional ByVal AltValue As Integer = 0) As Integer
        Dim lVal As so

        lVal = strAttribute(aXmlNode, NbAtributo).Trim.ToLower
        If cUtilCadena.IsNull(lVal) Then Return (AltValue)
        ' Fractions are rounded by CInt, so "2.7" gives 3. Numbers outside the Integer range
        ' throw.
        If Not IsNumeric(lVal) Then Return AltValue
        Return CInt(lVal)
    End Function

    Public Shared Function lngAttribute(ByRef aXmlNode As XmlNode, ByVal NbAtributo As String, Optional ByVal AltValue As Long = 0) As Long
        Dim lVal As so

        lVal = strAttribute(aXmlNode, NbAtributo).Trim.ToLower
        If cUtilCadena.IsNull(lVal) Then Return (AltValue)
        If Not IsNumeric(lVal) Then Return AltValue
        Return CLng(lVal)
    End Function

    Public Shared Function DblAttribute(ByRef aXmlNode As XmlNode, ByVal NbAtributo As String, Optional ByVal AltValue As Double = 0) As Double
        Dim lVal As so

        ' IsNumeric and CDbl read the decimal separator from the current culture.
        lVal = strAttribute(aXmlNode, NbAtributo).Trim().ToLower()
        If cUtilCadena.IsNull(lVal) Then Return (AltValue)
        If Not IsNumeric(lVal) Then Return AltValue
        Return CDbl(lVal)
    End Function

    ''' <summary>
    ''' Names are compared trimmed and case-insensitive. The first match is returned, or Nothing
    ''' if there is none.
    ''' </summary>
    Public Shared Function GetNodoHijoXNombre(ByRef aXMLNode As XmlNode, ByVal aNombre As String) As XmlNode
        For Each lHijo As XmlNode In aXMLNode.ChildNodes
            If lHijo.Name.ToLower.Trim() = aNombre.ToLower.Trim() Then Return (lHijo)
        Next
        GetNodoHijoXNombre = Nothing
    End Function
End Class
