' STAND-IN for Windows' cmd.exe, which cUtilcommand.Run starts as "cmd.exe /c command". It runs
' the command after /c with the machine's shell (/bin/sh -c), passes the shell's output through and
' exits with its exit code. Mono starts it by name once its folder is on PATH, as the tests set it.
Module Program

    Function Main(ByVal Args() As String) As Integer
        Dim Desde As Integer = If(Args.Length > 0 AndAlso Args(0).ToLower = "/c", 1, 0)
        Dim Comando As String = String.Join(" ", Args, Desde, Args.Length - Desde)
        Using Shell As Process = Process.Start(New ProcessStartInfo("/bin/sh", "-c '" & Comando.Replace("'", "'\''") & "'") With {.UseShellExecute = False})
            Shell.WaitForExit()
            Return Shell.ExitCode
        End Using
    End Function

End Module
