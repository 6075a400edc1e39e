''' <summary>
''' Opens PostgreSQL from the COMUNES_PG setting, writes two rows to a temporary table, reads them
''' back with cSelect_ and prints them; then checks a Spanish NIF.
''' </summary>
Module Program

    Function Main() As Integer
        Dim Cadena As New cConexionString(Environment.GetEnvironmentVariable("COMUNES_PG"), eEstilocadenadeconexion.dotnet,
                                          enumtipoconexion.PostgreSQL, enumtipoBaseDeDatos.PostgreSQL)
        Dim BD As cbasedatos = cbasedatos.GetApropiateBDObject(Cadena)
        If Not BD.Abrir() Then Return 1

        BD.EjecutarComando("CREATE TEMP TABLE ejemplo (id INT, nombre VARCHAR(40))")
        For Each Fila In {New Object() {1, "Ana"}, New Object() {2, "Luis"}}
            BD.EjecutarComando("INSERT INTO ejemplo (id, nombre) VALUES (@id, @nombre)", -1, False, CDebugItem.eTipoCodigo._Sin_Definir, "",
                               New Dictionary(Of String, Object) From {{"id", Fila(0)}, {"nombre", Fila(1)}})
        Next

        Dim Sel As New cSelect_(BD, "SELECT id, nombre FROM ejemplo ORDER BY id")
        Do While Not Sel.EOF
            Console.WriteLine("{0} {1}", Sel.Campo("id"), Sel.Campo("nombre"))
            Sel.MoveNext()
        Loop
        BD.Cerrar()

        Dim Nif As New cNIF("12345678z")
        Console.WriteLine("NIF {0}: {1}", Nif, If(Nif.EsValido, "valid", "not valid"))
        Return 0
    End Function

End Module
