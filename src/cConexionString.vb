' Parses a connection string into name/value pairs without opening any connection. The
' string-typed constructor converts its style, connection and database names through the
' StrConfig2 functions, then chains into the main constructor, which splits the text on
' semicolons. GetParametro reads the parsed pairs. The shared helpers build a temporary instance
' from a raw string, then read from it or rewrite it into a fixed SQL Server format.
Option Explicit On

''' <summary>
''' pèt saber la cadena de conexio utilitzada. No s'utilitza cap accès a la base de dades.
'''</summary>
<Serializable()> Public Class cConexionString
    Protected Str As String = String.Empty
    ''' <summary>
    ''' Str keeps the input exactly as received for ToString; Params holds the parsed pairs under
    ''' lowercased names.
    ''' </summary>
    Protected Params As New Hashtable
    Protected Sep() As Char = {Char.Parse(";")}
    Protected Tipo As eEstilocadenadeconexion = eEstilocadenadeconexion.plan

    Public TipoConnexion As enumtipoconexion = enumtipoconexion.sqlserver
    Public TipoBD As enumtipoBaseDeDatos = enumtipoBaseDeDatos.sqlserver

    Public Sub New(p_Str As String)
        Me.New(p_Str, eEstilocadenadeconexion.plan, enumtipoconexion.sqlserver, enumtipoBaseDeDatos.sqlserver)
    End Sub
    ''' <summary>
    ''' atencion los parametros se pasan como cadena. Hay que Convertirlos
    ''' </summary>
    ''' <param name="p_Str"></param>
    ''' <param name="aTipoCadena"></param>
    ''' <param name="aTipoConexion"></param>
    ''' <param name="aTipoBD"></param>
    ''' <remarks></remarks>
    Public Sub New(p_Str As String, _
                   aTipoCadena As String, _
                   aTipoConexion As String, _
                   aTipoBD As String)
        Me.New(p_Str, StrConfig2eEstilocadenadeconexion(aTipoCadena), _
                      StrConfig2eTipoDeConexion(aTipoConexion), _
                      StrConfig2eTipoDeBD(aTipoBD))
    End Sub

    ''' <summary>
    ''' Constructor de la clase de acceso a la cadena de conexion.
    ''' </summary>
    ''' <param name="p_Str"></param>
    ''' <param name="aTipoCadena"></param>
    ''' <param name="aTipoConex"></param>
    ''' <param name="aTipoBD"></param>
    ''' <remarks></remarks>
    Public Sub New(p_Str As String, aTipoCadena As eEstilocadenadeconexion, aTipoConex As enumtipoconexion, aTipoBD As enumtipoBaseDeDatos)
        Tipo = aTipoCadena
        TipoConnexion = aTipoConex
        TipoBD = aTipoBD
        ' A Nothing input becomes empty, which still yields one empty piece and so one entry with
        ' an empty name.
        Str = IIf(p_Str Is Nothing, String.Empty, p_Str).ToString
        ' At most 100 pieces are produced; anything after the 99th separator stays in the last
        ' piece.
        Dim vNombres() As String = Str.Split(Sep, 100)
        If Not vNombres Is Nothing Then
            For cont As Integer = 0 To vNombres.Length - 1
                Dim tmp As String = vNombres(cont)
                Dim Nombre As String
                Dim Valor As String
                Dim pos As Integer = tmp.IndexOf("=")
                ' Names are lowercased and trimmed but values are only trimmed, so lookups ignore
                ' case while values keep theirs. For example, "Server=srv1" is stored as server →
                ' srv1. A piece with no "=", or one starting with "=", is stored with the whole
                ' trimmed piece as both name and value.
                If pos > 0 Then
                    Nombre = tmp.Substring(0, pos).ToLower.Trim
                    Valor = tmp.Substring(pos + 1, tmp.Length - pos - 1).Trim
                Else
                    Nombre = tmp.Trim
                    Valor = tmp.Trim
                End If
                ' Hashtable.Add throws on a name already present, so a repeated name, or two empty
                ' pieces such as those from ";;", makes the constructor throw.
                Params.Add(Nombre, Valor)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Devuelve la cadena de conexion tarl cual nos ha sido entregada
    ''' </summary>
    ''' <returns>una cadena</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return Str
    End Function

    Public Function GetParametro(ParamName As String) As String
        ' Only the lookup name is lowercased, not trimmed; a missing name gives String.Empty
        ' rather than Nothing.
        If Params.Contains(ParamName.ToLower) Then
            Return Params(ParamName.ToLower).ToString
        Else
            Return String.Empty
        End If
    End Function
    Public Shared Function ConvertirCadenaSQLServer_VB6_to_PuntoNet(cadena As String) As String
        Dim tmp As New cConexionString(cadena)
        ' The placeholders are filled from server, database, uid and pwd; a name absent from the
        ' input leaves its slot empty.
        Dim res As String = "Data Source=PARAMSERVER;Initial Catalog=PARAMBASEDATOS;Persist Security Info=True;User ID=PARAMUSER;Password=PARAMPASSWORD; network=dbmssocn; "
        res = res.Replace("PARAMSERVER", tmp.GetParametro("server"))
        res = res.Replace("PARAMBASEDATOS", tmp.GetParametro("database"))
        res = res.Replace("PARAMUSER", tmp.GetParametro("uid"))
        res = res.Replace("PARAMPASSWORD", tmp.GetParametro("pwd"))

        Dim App As String = tmp.GetParametro("application name")
        ' Uses the input's application name when cUtilCadena.IsNull does not reject it, and a
        ' fixed default name otherwise.
        If Not cUtilCadena.IsNull(App) Then
            res &= " Application Name=" & App & ";"
        Else
            res &= " Application Name=.Net SQL Client [PLAN.W];"
        End If

        Return res
    End Function

    Public Shared Function GetParametro(cadena As String, Parametro As String) As String
        Dim tmp As New cConexionString(cadena)
        ' Parses the whole string on every call. A Nothing parameter name becomes empty, and the
        ' name is trimmed here, unlike in the instance lookup.
        Return tmp.GetParametro(If(Parametro, String.Empty).Trim.ToLower)
    End Function

    ''' <summary>
    ''' All three converters compare trimmed, lowercased text. Any unrecognised value falls back to
    ''' the same default as a rejected one: plan here, sqlserver in the other two.
    ''' </summary>
    Public Shared Function StrConfig2eEstilocadenadeconexion(value As String) As eEstilocadenadeconexion
        If cUtilCadena.IsNull(value) Then Return eEstilocadenadeconexion.plan
        Select Case value.Trim.ToLower
            Case ".net", "dotnet" : Return eEstilocadenadeconexion.dotnet
            Case Else
                Return eEstilocadenadeconexion.plan
        End Select
    End Function
    Public Shared Function StrConfig2eTipoDeConexion(value As String) As enumtipoconexion
        If cUtilCadena.IsNull(value) Then Return enumtipoconexion.sqlserver

        Select Case value.ToLower.Trim
            Case "sqlserver" : Return enumtipoconexion.sqlserver
            Case "oracle" : Return enumtipoconexion.oracle
            Case "postgresql" : Return enumtipoconexion.PostgreSQL
            Case "odbc" : Return enumtipoconexion.odbc
            Case Else
                Return enumtipoconexion.sqlserver
        End Select
    End Function
    Public Shared Function StrConfig2eTipoDeBD(value As String) As enumtipoBaseDeDatos
        If cUtilCadena.IsNull(value) Then Return enumtipoBaseDeDatos.sqlserver
        Select Case value.ToLower.Trim
            Case "sqlserver" : Return enumtipoBaseDeDatos.sqlserver
            Case "oracle" : Return enumtipoBaseDeDatos.oracle
            Case "access" : Return enumtipoBaseDeDatos.access
            Case "excel" : Return enumtipoBaseDeDatos.excel
            Case "db2" : Return enumtipoBaseDeDatos.db2
            Case "postgresql" : Return enumtipoBaseDeDatos.PostgreSQL
            Case Else
                Return enumtipoBaseDeDatos.sqlserver
        End Select
    End Function
End Class
