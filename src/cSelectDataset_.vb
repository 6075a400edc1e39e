' Loads a query result into a DataSet through cbasedatos for the cSelect_ base. Open_ makes the
' first result table the current m_DataTable and appends the rows of every later table to it,
' copying values by column position; OpenDataset only loads the set. Both clear m_Exception first.
' On a database error or an exception, both pass it to TrataExcepcion and return False. Close
' disposes the set and clears the reference, while Finalice only disposes it.
Option Strict On

Public Class cSelectDataset_
    Inherits cSelect_

#Region " Variables privadas "
    Protected m_DataSet As DataSet
#End Region

#Region " Métodos privados "


    Public Overrides Sub Finalice()
        If Not m_DataSet Is Nothing Then m_DataSet.Dispose()

    End Sub

#End Region

#Region " Propiedades "

    Public ReadOnly Property Dataset() As DataSet
        Get
            Return Me.m_DataSet
        End Get
    End Property

    Public Function ContieneAlgunResultado() As Boolean

        ' Expects a loaded set, since m_DataSet is Nothing before any successful open.
        If Me.m_DataSet.Tables.Count <= 0 Then Return False

        For Each DT As DataTable In Me.m_DataSet.Tables
            If DT.Rows.Count > 0 Then Return True
        Next

        Return False
    End Function

#End Region

#Region " metodos publicos "


    Public Overrides Function Open_(ByRef BD As cbasedatos, ByVal SQL As String, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir, Optional ByVal Info As String = "") As Boolean
        Try
            Me.m_Exception = Nothing

            Me.m_DataSet = BD.AbrirSelectEnDataSet_(SQL, TimeOut, Me.ForzarRollback, DbgTipo, Info)

            If BD.HayError Then
                TrataExcepcion(BD.exception)
                Return False
            End If

            ' A missing set with no database error also gives False, and m_Exception stays
            ' Nothing.
            If Me.m_DataSet Is Nothing Then Return False

            Dim PrimeraTabla As Boolean = True
            For Each DT As System.Data.DataTable In Me.m_DataSet.Tables

                If PrimeraTabla Then
                    Me.m_DataTable = Me.m_DataSet.Tables(0)
                    PrimeraTabla = False
                Else
                    For Each DR As DataRow In DT.Rows
                        Dim indice As Integer = 0
                        Dim nDR As DataRow = Me.m_DataTable.NewRow
                        For Each DC As DataColumn In Me.m_DataTable.Columns
                            ' Copying stops at the narrower table. With 3 target columns and 5
                            ' source columns, only the first 3 are copied; with 5 and 3, the last
                            ' two target cells stay empty.
                            If indice >= DT.Columns.Count Then Exit For

                            Try
                                ' A value the target column cannot hold is dropped, and the row is
                                ' still added.
                                nDR.Item(indice) = DR.Item(indice)
                            Catch ex As Exception
                                ' no mostramos la exception, pues el objetivo de este código es que las dos tablas 
                                ' tengan las columnas con el mismo nombre, y que que una de ellas tenga columnas en blanco
                                ' para que se puedan exportar a un excel sin que salga "columna sin nombre"
                            End Try
                            indice += 1
                        Next

                        Me.m_DataTable.Rows.Add(nDR)
                    Next
                End If
            Next

            ' The position resets to 1 even when the merged table has no rows.
            Me.m_indice = 1
            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Open_, this leaves m_DataTable and m_indice as they were and sends no debug type or
    ''' info, so results are read through Dataset.
    ''' </summary>
    Public Function OpenDataset(ByRef BD As cbasedatos, _
                                ByVal SQL As String, _
                                Optional ByVal TimeOut As Integer = -1 _
                                ) As Boolean
        Try
            Me.m_Exception = Nothing

            Me.m_DataSet = BD.AbrirSelectEnDataSet_(SQL, TimeOut, Me.ForzarRollback)

            If BD.HayError Then
                TrataExcepcion(BD.exception)
                Return False
            End If

            If Me.m_DataSet Is Nothing Then Return False

            Return True
        Catch ex As Exception
            TrataExcepcion(ex)
            Return False
        End Try
    End Function


    Public Overrides Sub Close()
        Try
            If Me.m_DataSet Is Nothing Then Exit Sub

            Me.m_DataSet.Dispose()
            Me.m_DataSet = Nothing
        Catch ex As Exception
            TrataExcepcion(ex)
        End Try
    End Sub

#End Region

#Region " Constructor "

#End Region
End Class
