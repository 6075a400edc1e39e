''' <summary>
''' Two cQueryGen subclasses that differ only in the SQL that pNow returns to read the database
''' server's current time; each constructor just hands its cbasedatos to the base.
''' </summary>
<Serializable()>
Public Class cQueryGeneratordb2
    Inherits cQueryGen
#Region "****************Constructor"
    Public Sub New(ByVal aBd As cbasedatos)
        MyBase.New(aBd)

    End Sub
#End Region
#Region "****************servicios"

    Protected Overrides Function pNow() As String
        ' DB2 requires a FROM clause, so the one-row catalog table sysibm.sysdummy1 supplies it.
        Return "SELECT current timestamp FROM sysibm.sysdummy1;"
    End Function

#End Region



End Class


<Serializable()>
Public Class cQueryGeneratorOffice
    Inherits cQueryGen

#Region "****************Constructor"
Public Sub New(ByVal aBd As cbasedatos)
    MyBase.New(aBd)


End Sub
#End Region


#Region "****************servicios"

Protected Overrides Function pNow() As String
    ' Unlike the DB2 version, NOW() is selected without any FROM clause.
    Return "SELECT NOW();"
End Function

#End Region


End Class
