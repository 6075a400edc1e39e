Imports System.IO

''' <summary>
''' Binary files kept in a column and written to disk.
''' </summary>
Public Class ArchivoTests

    ''' <summary>
    ''' Writes the bytes to a new temporary file and returns its path. The one test that uses it
    ''' deletes both files at its end.
    ''' </summary>
    Private Shared Function Temporal(ByVal Contenido() As Byte) As String
        Dim Ruta As String = Path.GetTempFileName
        File.WriteAllBytes(Ruta, Contenido)
        Return Ruta
    End Function

    ''' <summary>
    ''' Runs the same byte round trip on the PostgreSQL and ODBC connections. For both, the column
    ''' type comes from the PostgreSQL class's binary declaration.
    ''' </summary>
    <Theory>
    <InlineData(enumtipoconexion.PostgreSQL)>
    <InlineData(enumtipoconexion.odbc)>
    Public Sub BufferGoesToTheColumnAndBack(ByVal Conexion As enumtipoconexion)
        Dim BD As cbasedatos = Db.AbrirCon(Conexion)
        Db.ConTabla(BD, "id INT, archivo " & New cBDPgSQL(New cConexionString(Db.CadenaPg())).Declare_BINARY_Column,
            Sub(Tabla)
                BD.EjecutarComando("INSERT INTO " & Tabla & " (id) VALUES (1)")
                ' The buffer has zeros at both ends and a 255 in the middle. A round trip that
                ' trimmed zero bytes or changed high bytes would fail the equality below.
                Dim Datos() As Byte = {0, 1, 2, 255, 0}
                Assert.True(BD.GuardarArchivo(Tabla, "archivo", "WHERE id = 1", Datos))
                Dim Leidos() As Byte = Nothing
                Assert.True(BD.LeerArchivo(Tabla, "archivo", "WHERE id = 1", Leidos))
                Assert.Equal(Datos, Leidos)
            End Sub)
    End Sub

    <Fact>
    Public Sub FilesGoThroughTheColumnAndOverwriteWhatIsOnDisk()
        Dim BD As cbasedatos = Db.AbrirPg()
        Db.ConTabla(BD, "id INT, archivo BYTEA",
            Sub(Tabla)
                BD.EjecutarComando("INSERT INTO " & Tabla & " (id) VALUES (1), (2)")
                Dim Origen As String = Temporal({1, 2, 3, 4, 5, 6})
                Assert.True(BD.GuardarArchivo(Tabla, "archivo", "WHERE id = 1", Origen))
                Assert.Equal(6L, BD.ComprobarArchivo(Tabla, "archivo", "WHERE id = 1"))
                Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6}, BD.ObtenerBinarioArchivo(Tabla, "archivo", "WHERE id = 1"))

                ' The destination starts with 300 bytes, more than the six stored. The check below
                ' therefore shows that the read replaces the file rather than writing over its
                ' start.
                Dim Destino As String = Temporal(New Byte(299) {})
                Assert.True(BD.LeerArchivo(Tabla, "archivo", "WHERE id = 1", Destino))
                Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6}, File.ReadAllBytes(Destino))
                ' A NULL column writes nothing.
                Assert.False(BD.LeerArchivo(Tabla, "archivo", "WHERE id = 2", Destino))

                ' Resets the file to 300 bytes so the direct write is again checked to truncate.
                File.WriteAllBytes(Destino, New Byte(299) {})
                Assert.True(BD.guardarbinariodirectorio({7, 8}, Destino))
                Assert.Equal(New Byte() {7, 8}, File.ReadAllBytes(Destino))
                ' An empty buffer returns False and leaves the two-byte file from the previous
                ' write in place, as the length check shows.
                Assert.False(BD.guardarbinariodirectorio({}, Destino))
                Assert.Equal(2L, New FileInfo(Destino).Length)
                File.Delete(Origen)
                File.Delete(Destino)
            End Sub)
    End Sub

    <Fact>
    Public Sub AnImageBecomesPngBytesAndBack()
        Dim BD As cbasedatos = Db.AbrirPg()
        Using Bmp As New Drawing.Bitmap(3, 2)
            Bmp.SetPixel(1, 1, Drawing.Color.Red)
            ' Counts the temporary files named tmp*.tmp before the conversion. The equal count
            ' afterwards shows that Image2Bytes leaves no such file behind.
            Dim Temporales As Integer = Directory.GetFiles(Path.GetTempPath, "tmp*.tmp").Length
            Dim Bytes() As Byte = BD.Image2Bytes(Bmp)
            Assert.Equal(Temporales, Directory.GetFiles(Path.GetTempPath, "tmp*.tmp").Length)
            ' The output must start with the four-byte PNG file signature.
            Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, Bytes.Take(4).ToArray)
            Dim Img As Drawing.Bitmap = CType(BD.Bytes2Image(Bytes), Drawing.Bitmap)
            ' Only pixel (1,1) was set. Reading it back as red checks that the decode kept both
            ' position and colour.
            Assert.Equal(Drawing.Color.Red.ToArgb, Img.GetPixel(1, 1).ToArgb)
        End Using
        BD.Cerrar()
    End Sub

End Class
