Imports System.Collections.Generic
Imports System.Text
Public Class cQuerySet

#Region "Propiedades"

    ' imaginates que quieras crear un proceso de actualizacion en masa como un ETL. 
    ' Este objeto puede contener una SET de querys del tipo
    ' a.- Create Table
    ' b.- Create Index
    ' c.- Create Trigger
    ' d.- Insert into VALUES :PSET0ID , :PSET0NAME         (si necesitas un contador arbitario usa :PSET0)

    ' .- Luego puedes transferir todo el set con start end transaction

    Protected PListOfQuerys As New SortedList(Of Integer, cQueryGen)
    Public DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir
    Public DbgInfo As String = String.Empty

    Public UseTransaction As Boolean = False

#End Region

#Region "Constructores"
#End Region

#Region "Inicializador"
#End Region

#Region "Metodos"
    '--------------------------------------------------------------------------------------------

    Public Function Add(aQ As cQueryGen) As cQueryGen
        ' Keys run 1, 2, 3… in order of addition, so both execution methods follow insertion
        ' order.
        PListOfQuerys.Add(PListOfQuerys.Count + 1, aQ)
        Return aQ
    End Function

    '--------------------------------------------------------------------------------------------
    'Tranformar y ejecutar todas las querys ...
    Public Function Build_And_Execute(aBD As cbasedatos) As SortedList(Of Integer, cSelect_)
        If UseTransaction Then aBD.BeginTransaction()
        Try

            Dim retOut As New SortedList(Of Integer, cSelect_)
            For Each orden As Integer In Me.PListOfQuerys.Keys
                Dim aQ As cQueryGen = PListOfQuerys(orden)
                ' A query takes the set's debug values only when it has none of its own.
                If aQ.DbgTipo = CDebugItem.eTipoCodigo._Sin_Definir Then aQ.DbgTipo = Me.DbgTipo
                If IsNull(aQ.DbgInfo) Then aQ.DbgInfo = Me.DbgInfo
                Call retOut.Add(orden, aQ.Build_And_Execute)
            Next
            'ok Fin
            If UseTransaction Then aBD.CommitTransaction()
            Return retOut
        Catch ex As Exception
            ' Any failing query rolls back the whole transaction, and no partial results are
            ' returned.
            If UseTransaction Then aBD.rollbacktransaction()
            Throw ex
        End Try
    End Function

    '--------------------------------------------------------------------------------------------
    'Tranformar y ejecutar todas las querys como un script ...
    Public Function Build_And_Execute_As_Script(aBD As cbasedatos) As Boolean
        Try
            Dim sScript As New System.Text.StringBuilder
            Dim timeout As Integer = -1
            Dim Parametros As New System.Collections.Generic.Dictionary(Of String, Object)
            Dim OffsetTimeParams As Integer = 0
            For Each orden As Integer In Me.PListOfQuerys.Keys
                OffsetTimeParams += 1

                Dim aQ As cQueryGen = PListOfQuerys(orden)
                If aQ.DbgTipo = CDebugItem.eTipoCodigo._Sin_Definir Then aQ.DbgTipo = Me.DbgTipo
                If IsNull(aQ.DbgInfo) Then aQ.DbgInfo = Me.DbgInfo

                'Los nombres de parametros que se renombran los modificamos ...
                ' A first Build gives the unnamed parameters and values their names, so each keeps
                ' its own name under the prefix.
                aQ.Build()
                For Each aParam As cQueryGen.cParam In aQ.Parameters.Concat(aQ.Values)
                    ' Parameters are renamed in place with the query's position, e.g. "ID" in the
                    ' second query becomes "PSET2ID", so names from different queries cannot
                    ' collide in one script.
                    aParam.Nombre = "PSET" & OffsetTimeParams & aParam.Nombre
                Next
                Dim Q2 As cSelect_ = aQ.Build()
                ' Each statement is closed with ";" unless it already ends with one.
                sScript.AppendLine(Q2.Query & IIf(Q2.Query.EndsWith(";"), String.Empty, ";"))

                ' The script timeout is the sum of the positive query timeouts, e.g. 30 and 60
                ' give 90; it stays -1 when no query sets one.
                If (aQ.TimeOut > 0) Then
                    If timeout < 0 Then
                        timeout = aQ.TimeOut
                    Else
                        timeout += aQ.TimeOut
                    End If

                End If

                For Each ParamName As String In Q2.Paramters.Keys
                    ' On a repeated parameter name the first value is kept.
                    If Parametros.ContainsKey(ParamName) = False Then
                        Parametros.Add(ParamName, Q2.Paramters(ParamName))
                    End If
                Next

            Next

            aBD.EjecutarScript(sScript.ToString, timeout, False, Me.DbgTipo, Me.DbgInfo, Parametros)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '--------------------------------------------------------------------------------------------
#End Region

End Class
