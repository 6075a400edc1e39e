' Renders Web Forms controls to HTML. RenderControl writes one control through an HTML 3.2 writer
' into a string, and RenderInnerHTMLControl joins its children's output line by line, without the
' parent's own tag.
Imports System.Text
Imports System.Web.UI
Imports System.Web

Public Class cUtilHTML

    Public Shared Function RenderControl(ByVal C As Control) As String
        Dim sb As New StringBuilder
        Dim sw As New System.IO.StringWriter(sb)
        Dim hw As New System.Web.UI.Html32TextWriter(sw)
        C.RenderControl(hw)
        Return sb.ToString
    End Function

    Public Shared Function RenderInnerHTMLControl(ByVal C As Control) As String
        Dim sb As New StringBuilder

        For Each Hijo As Control In C.Controls
            sb.AppendLine(RenderControl(Hijo))
        Next

        Return sb.ToString
    End Function

End Class
