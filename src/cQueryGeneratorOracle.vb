<Serializable()>
Public Class cQueryGeneratorOracle
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' Oracle requires a FROM clause; DUAL has exactly one row.
        Return "SELECT SYSDATE FROM DUAL"
    End Function

#End Region

End Class
