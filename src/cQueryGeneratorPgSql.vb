<Serializable()>
Public Class cQueryGeneratorPgSql
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' PostgreSQL accepts SELECT without a FROM clause.
        Return "SELECT NOW();"
    End Function

#End Region

End Class
