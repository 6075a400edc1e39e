' Deletes aged files from a directory and compares files by MD5 digest. The shared
' FechaProximoBorrado limits cleanup across all callers to at most one scan per hour, whatever the
' directory. Comparison rejects files of unequal length before hashing, then matches digests byte
' by byte.
Option Strict On

Imports System
Imports system.data
Imports System.IO 'DirectoryInfo
Imports System.Security.Cryptography

<Serializable()> _
Public Class cUtilTmpFiles
    Public Const TMPFILES As String = "TmpFiles"                'Nombre del Directorio
    Public Const RUTAREL_TMPFILES As String = "./" & TMPFILES & "/"       'Ruta relativa
    'Control de Tarea
    Protected Shared FechaProximoBorrado As Date = Nothing

    ''' <summary>
    ''' Non-numeric text falls back to 24 hours before forwarding to the integer overload.
    ''' </summary>
    Public Shared Sub BorrarFicherosAntiguos(ByVal Directorio As String, ByVal AntiguedadEnHoras As String, Optional ByVal Plantilla As String = "")
        Dim lAntig As Integer = 24
        If IsNumeric(AntiguedadEnHoras) Then lAntig = CInt(AntiguedadEnHoras)
        BorrarFicherosAntiguos(Directorio, lAntig, Plantilla)
    End Sub

    Public Shared Sub BorrarFicherosAntiguos(ByVal Directorio As String, ByVal AntiguedadEnHoras As Integer, Optional ByVal Plantilla As String = "")
        Try
            ' An unset Date is its minimum value, so the first call proceeds; later calls return
            ' until the hour set below passes.
            If DateTime.Now < FechaProximoBorrado Then Exit Sub
            ' Set before scanning, so a failed scan still waits an hour.
            FechaProximoBorrado = DateTime.Now.AddHours(1)
            Dim lDirInfo As DirectoryInfo = New DirectoryInfo(Directorio)
            ' A negative age is clamped to 0, so any file created before now qualifies.
            If AntiguedadEnHoras < 0 Then AntiguedadEnHoras = 0

            If lDirInfo.Exists Then
                ' Example: age 24 at 10:00 deletes files created before 10:00 the previous day.
                Dim lFecha As Date = DateTime.Now.AddHours(-AntiguedadEnHoras)
                Dim lFileInfos() As FileInfo
                If Plantilla <> "" Then lFileInfos = lDirInfo.GetFiles(Plantilla) Else lFileInfos = lDirInfo.GetFiles()
                For Each lFInfo As FileInfo In lFileInfos
                    Try
                        ' Each deletion is caught on its own so a locked file doesn't stop the
                        ' loop.
                        If lFInfo.CreationTime < lFecha Then lFInfo.Delete()
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The digest bytes are decoded as text with the default encoding; a hashing failure gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function checkMD5(ByVal ruta As String) As Object
        Dim md5Create As MD5 = MD5.Create
        Dim stream As FileStream = File.OpenRead(ruta)
        Try
            Return System.Text.Encoding.Default.GetString(md5Create.ComputeHash(stream))
        Catch ex As Exception
            Return String.Empty
        Finally
            stream.Close()
        End Try
    End Function

    Public Shared Function isTheSameFile_Aprox(ByVal Ruta1 As String, ByVal Ruta2 As String) As Boolean
        Dim lFI1 As FileInfo
        Dim lFI2 As FileInfo

        lFI1 = New FileInfo(Ruta1)
        lFI2 = New FileInfo(Ruta2)
        ' Files of different length can't match, so neither is hashed.
        If lFI1.Length <> lFI2.Length Then
            lFI1 = Nothing
            lFI2 = Nothing
            Return False
        End If

        Dim lMD5Bytes1() As Byte
        Dim lMD5Bytes2() As Byte

        Using lFs1 As FileStream = lFI1.OpenRead()
            Try
                Dim md5Create As MD5 = MD5.Create
                lMD5Bytes1 = md5Create.ComputeHash(lFs1)
            Catch ex As Exception
                Throw ex
            Finally
                lFs1.Close()
            End Try
        End Using

        Using lFs2 As FileStream = lFI2.OpenRead()
            Try
                Dim md5Create As MD5 = MD5.Create
                lMD5Bytes2 = md5Create.ComputeHash(lFs2)
            Catch ex As Exception
                Throw ex
            Finally
                lFs2.Close()
            End Try
        End Using

        If lMD5Bytes1.Length <> lMD5Bytes2.Length Then
            lFI1 = Nothing
            lFI2 = Nothing
            Return False
        End If

        Dim lCnt As Integer

        ' Any differing byte of the two digests means different content.
        For lCnt = 0 To lMD5Bytes1.Length - 1
            If lMD5Bytes1(lCnt) <> lMD5Bytes2(lCnt) Then
                lFI1 = Nothing
                lFI2 = Nothing
                Return False
            End If
        Next

        lFI1 = Nothing
        lFI2 = Nothing
        Return True

    End Function
End Class
