Public Class cUtilcommand

    ''' <summary>
    ''' True only means cmd.exe started and its output was read to the end. The command's exit code
    ''' is not checked, and exceptions go to MensajeError.
    ''' </summary>
    Public Shared Function Run(ByVal Commando As String, ByRef Respuesta As String, ByRef MensajeError As String) As Boolean
        Try
            '  El Shell de MSDos cmd.exe lanzará el commando pasado por parámetro.
            '  En el startInfo del proceso creado hay que indicar que es el cmd quien
            '   lanza el comando y que se redireccione la salida del proceso a un buffer
            '   esto se consigue añadiendo UseShellExecute = false y RedirectStandardOutput = true
            '  El Redirect permite acceder a la salida del commando en una variable .net que almacena un string

            MensajeError = ""
            Respuesta = ""
            ' "/c" makes cmd.exe exit after the command, so ReadToEnd returns once the command
            ' finishes. The error output is read, and dropped, as it comes, so a full pipe never
            ' stops the command.
            Using tool As Process = Process.Start(New ProcessStartInfo("cmd.exe") With {.Arguments = "/c " & Commando, .CreateNoWindow = True, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
                tool.BeginErrorReadLine()
                Respuesta = tool.StandardOutput.ReadToEnd()
                tool.WaitForExit()
            End Using
            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            Return False
        End Try
    End Function

End Class
