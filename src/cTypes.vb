' Enumerations naming the connection provider, database engine and connection string style.
#Region "Enumeraciones"
Public Enum enumtipoconexion
    _SinConexion = 0
    sqlserver = 1
    oledb = 2
    odbc = 3
    oracle = 4
    ''' <summary>
    ''' No provider has value 5; PostgreSQL stays 6.
    ''' </summary>
    PostgreSQL = 6
End Enum

Public Enum enumtipoBaseDeDatos
    _SinEspecificar = 0
    sqlserver = 1
    access = 2
    excel = 3
    oracle = 4
    db2 = 5
    PostgreSQL = 6
End Enum

#End Region

Public Enum eEstilocadenadeconexion
    plan = 0
    dotnet = 1
End Enum
