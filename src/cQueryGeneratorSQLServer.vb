<Serializable()>
Public Class cQueryGeneratorSQLServer
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' SQL Server has GETDATE and needs no FROM clause.
        Return "SELECT GETDATE();"
    End Function

#End Region

End Class
