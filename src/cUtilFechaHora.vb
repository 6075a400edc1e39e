' Converts between the program's numeric and text date-time layouts and .NET Date values, and
' formats them for display. Dates travel as yyyyMMdd numbers, times as HHmm numbers, and
' date-times as yyyyMMddHHmm text, or yyyyMMddHHmmss when seconds are kept. Dia, Mes and Ano split
' a yyyyMMdd value by integer arithmetic and feed Fecha2Date, which the month, difference and
' day-name helpers go through; Date2Fecha packs a Date back. The public Fecha2Formato* wrappers
' route to one private formatter with fixed flags, and the date-time difference helpers parse both
' ends with FechaHora2DateTime before measuring.
Option Explicit On

<Serializable()>
Public Class cUtilFechaHora

    Public Shared Function YYYYMMDD2Date(ByVal Fech As Long) As Date
        Return Fecha2Date(Fech)
    End Function

    Public Shared Function Fecha2Date(ByVal Fech As Long) As Date
        Try
            Dim vdiaFecha As Integer = Dia(Fech)
            Dim vmesFecha As Integer = Mes(Fech)
            Dim vAnoFecha As Integer = Ano(Fech)
            ' Built from its parts, so no culture reads the day as the month. A two-digit year
            ' counts as CDate counts it: 240305 gives 5 Mar 2024.
            Fecha2Date = New Date(Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(vAnoFecha), vmesFecha, vdiaFecha)
        Catch ex As Exception
            ' Any value that is not a date, such as 0 (month and day 0), returns Date.MinValue
            ' instead of throwing.
            Fecha2Date = Date.MinValue
        End Try
    End Function

    Public Shared Function Date2Fecha(ByVal Fech As Date) As Long
        ' Packs the parts into yyyyMMdd: 5 Mar 2024 gives 5 + 300 + 20240000 = 20240305.
        Date2Fecha = Day(Fech) + Month(Fech) * 100 + Year(Fech) * 10000
    End Function

    Public Shared Function Formato2Fecha(Dat As DateTime) As Long
        Return Val(Dat.ToString("yyyyMMdd"))
    End Function

    Public Shared Function Formato2Fecha(ByVal Cad As String, Optional ByVal Separador As String = "/") As Long
        Try
            If Cad Is Nothing Then Return 0


            If Separador Is Nothing Then Separador = "/"

            ' A text with other than two separators fails the count check below and returns 0.
            Dim vPartes() As String = Cad.Split(New String() {Separador}, 10, StringSplitOptions.None)
            If vPartes.Length <> 3 Then
                Return 0
            End If

            ' Parts are read as year, month, day: "2024/03/05" gives 20240305, while a day-first
            ' "05/03/2024" gives 52324. Val reads only leading digits, so a non-numeric part
            ' counts as 0.
            Dim aFecha As Long = Val(vPartes(0)) * 10000 + Val(vPartes(1)) * 100 + Val(vPartes(2))
            Return aFecha
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds display text for a yyyyMMdd value given as a number or digit text. With PrimeroElAno
    ''' the year goes first as yyyy/MM/dd, otherwise last as dd/MM/yy(yy); with ConAno off both
    ''' orders give dd/MM. ConNombreDia adds "." and the short weekday name. A zero value gives
    ''' PorDefecto, and any error, including a null fecha, gives an empty string.
    ''' </summary>
    Private Shared Function Fecha2FormatoGlobal(ByVal fecha As Object, ByVal AnoCorto As Boolean, ByVal Separador As Object, ByVal PorDefecto As String, ByVal ConNombreDia As Boolean, ByVal PrimeroElAno As Boolean, ByVal ConAno As Boolean) As String


        Dim vano As String
        Try
            If AnoCorto Then
                ' Mod 100 with "0#" keeps two digits: 2005 gives "05".
                vano = Format(Ano(fecha) Mod 100, "0#")
            Else
                vano = CStr(Ano(fecha))
            End If

            If Not ConAno Then vano = ""

            ' Val treats 0, "0" and an empty string alike, so each gives PorDefecto rather than
            ' "00/00".
            If Val(fecha.ToString.Trim) = 0 Then
                Fecha2FormatoGlobal = PorDefecto
            Else
                If PrimeroElAno Then
                    If vano = "" Then
                        Fecha2FormatoGlobal = CStr(Format(Dia(fecha), "0#") & Separador & Format(Mes(fecha), "0#"))
                    Else
                        Fecha2FormatoGlobal = CStr(vano & Separador & Format(Mes(fecha), "0#") & Separador & Format(Dia(fecha), "0#"))
                    End If
                Else

                    If vano = "" Then
                        Fecha2FormatoGlobal = CStr(Format(Dia(fecha), "0#") & Separador & Format(Mes(fecha), "0#"))
                    Else
                        Fecha2FormatoGlobal = CStr(Format(Dia(fecha), "0#") & Separador & Format(Mes(fecha), "0#") & Separador & vano)
                    End If

                End If
                If ConNombreDia Then
                    ' fecha may be text such as "20240305", so Val turns it into the number
                    ' NombreDiaSemana expects.
                    Fecha2FormatoGlobal = Fecha2FormatoGlobal & "." & NombreDiaSemana(CLng(Val(fecha)), 1) & ""
                End If
            End If
        Catch ex As Exception
            Fecha2FormatoGlobal = ""
        End Try
    End Function

    ''' <summary>
    ''' Year first with the weekday: 20240305 gives "2024/03/05." followed by the short day name.
    ''' </summary>
    Public Shared Function Fecha2Formato(ByVal fecha) As String

        Fecha2Formato = Fecha2FormatoGlobal(fecha, False, "/", "", True, True, True)
    End Function

    Public Shared Function Fecha2Formato(ByVal fecha, ByVal Separador) As String
        Fecha2Formato = Fecha2FormatoGlobal(fecha, False, Separador, "", True, True, True)
    End Function

    ''' <summary>
    ''' Day first with a two-digit year: 20240305 gives "05/03/24." plus the short day name.
    ''' </summary>
    Public Shared Function Fecha2FormatoCorto(ByVal fecha As Object, Optional ByVal Separador As Object = "/", Optional ByVal PorDefecto As String = "") As String
        Fecha2FormatoCorto = Fecha2FormatoGlobal(fecha, True, Separador, PorDefecto, True, False, True)
    End Function

    ''' <summary>
    ''' The year is dropped, so 20240305 gives "05/03." plus the short day name.
    ''' </summary>
    Public Shared Function Fecha2FormatoSinAno(ByVal fecha As Object, Optional ByVal Separador As Object = "/", Optional ByVal PorDefecto As String = "") As String
        Fecha2FormatoSinAno = Fecha2FormatoGlobal(fecha, True, Separador, PorDefecto, True, True, False)
    End Function

    ''' <summary>
    ''' Same layout as Fecha2Formato with "." as default separator, e.g. "2024.03.05." plus the day
    ''' name.
    ''' </summary>
    Public Shared Function Fecha2FormatoLista(ByVal fecha, Optional ByVal Separador = ".") As String
        Fecha2FormatoLista = Fecha2FormatoGlobal(fecha, False, Separador, "", True, True, True)
    End Function

    Public Shared Function PrimerDiaMesAnterior(ByVal aFecha As Long) As Long
        Try
            Dim DI As Date = Fecha2Date(aFecha)

            ' DateAdd clamps the day to the shorter month, so 31 Mar 2024 steps to 29 Feb 2024
            ' before the day is reset to 1, giving 20240201.
            DI = DateAdd("m", -1, DI)

            DI = DateAdd("d", (Day(DI) - 1) * -1, DI)
            PrimerDiaMesAnterior = Date2Fecha(DI)
        Catch ex As Exception
            ' Nothing as Long is 0; an input that is not a date arrives as Date.MinValue, and
            ' stepping a month back from it throws.
            Return Nothing
        End Try
    End Function

    Public Shared Function PrimerDiaMesActual(ByVal aFecha As Long) As Long
        Try

            Dim DI As Date = Fecha2Date(aFecha)
            ' Subtracting day minus one lands on the 1st: 20240315 gives 20240301. An input that
            ' is not a date becomes Date.MinValue and returns 10101, not 0.
            DI = DateAdd("d", (Day(DI) - 1) * -1, DI)

            Return Date2Fecha(DI)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ano, Mes and Dia accept any value that converts to a number, including digit text such as
    ''' "20240305"; a failed conversion leaves 0. For 20240305: Ano 2024, Mes 202403 Mod 100 = 3,
    ''' Dia 5.
    ''' </summary>
    Public Shared Function Ano(ByVal fecha) As Integer
        On Error Resume Next
        Ano = 0

        Ano = (fecha) \ 10000
    End Function

    Public Shared Function Mes(ByVal fecha) As Integer
        On Error Resume Next
        Mes = 0

        Mes = (fecha \ 100) Mod 100
    End Function

    Public Shared Function Dia(ByVal fecha) As Integer
        On Error Resume Next
        Dia = 0
        Dia = fecha Mod 100
    End Function

    ''' <summary>
    ''' Result is Fecha1 minus Fecha2 in days: (20240310, 20240305) gives 5 and the swapped call -5.
    ''' A value that is not a date is measured as Date.MinValue instead of failing.
    ''' </summary>
    Public Shared Function DiasDiferencia(ByVal Fecha1 As Long, ByVal Fecha2 As Long) As Long
        Try
            Dim aFecha1 As Date = Fecha2Date(Fecha2)
            Dim aFecha2 As Date = Fecha2Date(Fecha1)

            DiasDiferencia = DateDiff("d", aFecha1, aFecha2)
        Catch ex As Exception
            DiasDiferencia = 0
        End Try
    End Function

    ''' <summary>
    ''' Signed minutes from the first yyyyMMddHHmm text to the second; a blank side gives 0.
    ''' </summary>
    Public Shared Function DiferenciaEntreFechaHorasEnMinutos(ByVal FechaHora1 As String, ByVal FechaHora2 As String) As Long
        Dim aFecha1 As Date
        Dim aFecha2 As Date

        If Trim(FechaHora1) = "" Or Trim(FechaHora2) = "" Then Return 0

        aFecha1 = FechaHora2DateTime(FechaHora1)
        aFecha2 = FechaHora2DateTime(FechaHora2)
        Return DateDiff("n", aFecha1, aFecha2)

    End Function

    ''' <summary>
    ''' Returns the gap as Spanish text of years, months, days, hours and minutes, non-negative
    ''' whichever argument comes first.
    ''' </summary>
    Public Shared Function DiferenciaEntreFechaHoras(ByVal FechaHora1 As String, ByVal FechaHora2 As String)
        DiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras(FechaHora1, FechaHora2, EnumDiferenciaEntreFechaHorasTipo.pDiferenciaEntreFechaHorasTipoFormatoFechaHora)
    End Function
    ''' <summary>
    ''' Empty, missing or zero inputs give Nothing. The ends are ordered by text comparison, which
    ''' follows time order because the fixed-width digits sort like numbers. Each unit is then
    ''' counted greedily, largest first, by stepping the earlier end until one more step would pass
    ''' the later end.
    ''' </summary>
    Private Shared Function pDiferenciaEntreFechaHoras(ByVal FechaHora1 As String, ByVal FechaHora2 As String, ByVal Tipo As EnumDiferenciaEntreFechaHorasTipo)
        Try
            If FechaHora1 = "" Or FechaHora2 = "" Or FechaHora2 Is Nothing Or FechaHora1 Is Nothing Then Return Nothing
            If Val(FechaHora1) = 0 Or Val(FechaHora2) = 0 Then Return Nothing

            Dim RMenor As Date
            Dim rMayor As Date

            If FechaHora1 > FechaHora2 Then
                RMenor = FechaHora2DateTime(FechaHora2)
                rMayor = FechaHora2DateTime(FechaHora1)
            Else
                RMenor = FechaHora2DateTime(FechaHora1)
                rMayor = FechaHora2DateTime(FechaHora2)
            End If

            Dim A As Long = 0
            Dim M As Long = 0
            Dim d As Long = 0
            Dim h As Long = 0
            Dim n As Long = 0

            If Tipo = EnumDiferenciaEntreFechaHorasTipo.pDiferenciaEntreFechaHorasTipoFormatoFechaHora Then
                ' Years and months are counted only for the text type; for any other Tipo the day
                ' loop absorbs the whole span, which the minute total below relies on.
                Do While DateAdd("yyyy", 1, RMenor) <= rMayor
                    RMenor = DateAdd("yyyy", 1, RMenor)
                    A = A + 1
                Loop
                Do While DateAdd("m", 1, RMenor) <= rMayor
                    RMenor = DateAdd("m", 1, RMenor)
                    M = M + 1
                Loop

            End If

            ' Each step is one DateAdd, so work grows with the span: a two-year gap in minute mode
            ' takes about 730 day steps.
            Do While DateAdd("d", 1, RMenor) <= rMayor
                RMenor = DateAdd("d", 1, RMenor)
                d = d + 1
            Loop
            Do While DateAdd("h", 1, RMenor) <= rMayor
                RMenor = DateAdd("h", 1, RMenor)
                h = h + 1
            Loop
            ' Compared through yyyyMMddHHmm text, so seconds play no part; fewer than 60 steps
            ' remain after the hour loop.
            Do While DateTime2FechaHora(RMenor) <> DateTime2FechaHora(rMayor)
                RMenor = DateAdd("n", 1, RMenor)
                n = n + 1
            Loop

            If Tipo = EnumDiferenciaEntreFechaHorasTipo.pDiferenciaEntreFechaHorasTipoFormatoFechaHora Then
                pDiferenciaEntreFechaHoras = ""
                ' From 202401010000 to 202403021530 the counts are 2 months, 1 day, 15 hours, 30
                ' minutes, giving " 2 meses 1 dia 15 horas 30 minutos" with a leading space; zero
                ' units are left out.
                If A <> 0 Then pDiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras & " " & A & " año" & IIf(A <> 1, "s", "")
                If M <> 0 Then pDiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras & " " & M & " mes" & IIf(M <> 1, "es", "")

                If d <> 0 Then pDiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras & " " & d & " dia" & IIf(d <> 1, "s", "")
                If h <> 0 Then pDiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras & " " & h & " hora" & IIf(h <> 1, "s", "")
                If n <> 0 Then pDiferenciaEntreFechaHoras = pDiferenciaEntreFechaHoras & " " & n & " minuto" & IIf(n <> 1, "s", "")
            Else
                ' Days*1440 + hours*60 + minutes, valid because years and months were not split
                ' off.
                Return n + h * 60 + d * 24 * 60
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function Hora2Time(ByVal Hora As Integer) As Date
        ' Goes through "HH:mm" text, so 930 gives 09:30 on the default date, and 0 gives "00:00"
        ' rather than the "*" placeholder.
        Hora2Time = CDate(Hora2Formato(Hora, False, "*"))
    End Function

    Public Shared Function Time2Hora(ByVal Hora As Date) As Integer
        ' 15:30 gives 1530.
        Time2Hora = Hour(Hora) * 100 + Minute(Hora)
    End Function

    Public Shared Function Hora2Formato(ByVal aHora As Object, Optional ByVal blanco As Boolean = False, Optional ByVal txtBlanco As String = "*") As String
        Try
            Dim H As Integer
            If aHora Is Nothing Then
                H = 0
            Else
                H = Val(aHora)
            End If

            If H = 0 Then
                If blanco Then
                    Hora2Formato = txtBlanco
                Else
                    Hora2Formato = "00:00"
                End If
            Else
                ' Hundreds are hours and the rest minutes: 930 gives "09:30". No range check is
                ' made, so 2575 gives "25:75".
                Hora2Formato = Format(H \ 100, "0#") & ":" & Format(H Mod 100, "0#")
            End If

        Catch ex As Exception
            Hora2Formato = ""
        End Try
    End Function

    Public Shared Function Hora2Minutos(ByVal aHora As Long) As Long
        ' HHmm to minutes since midnight: 930 gives 9*60 + 30 = 570.
        Return (aHora \ 100) * 60 + aHora Mod 100
    End Function

    Public Shared Function Minutos2Time(ByVal Minutos As Long) As String
        On Error Resume Next
        Minutos = Math.Abs(Minutos)

        ' The sign is dropped first, so -90 gives 1:30, returned as text in the current culture's
        ' time format. From 1440 minutes the hour reaches 24, CDate rejects it, and the swallowed
        ' error leaves the result Nothing.
        Minutos2Time = CDate(CStr(Minutos \ 60) & ":" & Format(Minutos Mod 60, "0#"))
    End Function

    Public Shared Function Time2Minutos(ByVal Hora As Date) As Integer
        ' 15:30 gives 930; seconds are ignored.
        Time2Minutos = Hour(Hora) * 60 + Minute(Hora)
    End Function

    Public Shared Function Minutos2FormatoBonito(ByVal Minutos) As String
        ' Nothing, zero and negatives all become 0, and the result is then an empty string.
        If Minutos Is Nothing Or Minutos < 1 Then
            Minutos = 0
        Else
            Minutos = Val(Minutos)
        End If
        ' 1505 splits into 1 day (1440), 1 hour and 5 minutes, written "1 dia 1 hora 05 minutos";
        ' counts above 1 are padded to two digits by "#00".
        Dim mdias As Long = Minutos \ (60 * 24)
        Minutos = Minutos - mdias * 60 * 24
        Dim mhoras As Long = Minutos \ 60

        Minutos = Minutos - mhoras * 60

        Minutos2FormatoBonito = ""
        If mdias <> 0 Then
            If mdias = 1 Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & "1 dia"
            Else
                If mdias > 1 Then Minutos2FormatoBonito = Minutos2FormatoBonito & mdias.ToString("#00") & " dias"
            End If
        End If
        If mhoras <> 0 Then
            If Minutos2FormatoBonito <> "" Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & " "
            End If
            If mhoras = 1 Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & "1 hora"
            Else
                If mhoras > 1 Then Minutos2FormatoBonito = Minutos2FormatoBonito & mhoras.ToString("#00") & " horas"
            End If
        End If
        If Minutos <> 0 Then
            If Minutos2FormatoBonito <> "" Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & " "
            End If

            If Minutos = 1 Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & "1 minuto"
            ElseIf Minutos > 1 Then
                Minutos2FormatoBonito = Minutos2FormatoBonito & CLng(Minutos).ToString("#00") & " minutos"
            End If
        End If
    End Function

    Public Shared Function Minutos2Formato(ByVal Minutos As Object, Optional ByVal Car As String = ":", Optional ByVal Vacio As Boolean = False) As String
        If Minutos Is Nothing Then
            Minutos = 0
        Else
            Minutos = Val(Minutos)
        End If

        ' Hours are neither wrapped nor padded: 570 gives "9:30" and 1505 gives "25:05". Vacio
        ' only turns a zero total into an empty string.
        Return IIf(Minutos = 0 And Vacio, "", Minutos \ 60 & Car & Format(Minutos Mod 60, "0#"))

    End Function

    ''' <summary>
    ''' Returns text: "9:30" gives "570"; anything without exactly one separator gives "0".
    ''' </summary>
    Public Shared Function Formato2Minutos(ByVal fMinutos As String, Optional ByVal Car As String = ":") As String
        If fMinutos = "" Or fMinutos Is Nothing Then
            Return 0
        End If

        Dim vPartes() As String = fMinutos.Split(New String() {Car}, StringSplitOptions.None)
        If vPartes.Length <> 2 Then
            Return 0
        End If

        Dim Minutos As String = Val(vPartes(0)) * 60 + Val(vPartes(1))
        Return Minutos
    End Function

    Public Shared Function Ahora2FechaHora() As String
        ' Returns Now as yyyyMMddHHmm text.
        Return DateTime2FechaHora(Now())
    End Function

    Public Shared Function DateTime2FechaHora(ByVal FechHr As DateTime) As String
        ' 24-hour clock to the minute: 15:30:45 on 5 Mar 2024 gives "202403051530", dropping
        ' seconds.
        Return FechHr.ToString("yyyyMMddHHmm")
    End Function

    Public Shared Function FechaHora2DateTime(ByVal FechHr As String) As Date
        ' Needs all twelve characters: the first eight are the date and the last four the HHmm
        ' time, so "202403051530" gives 5 Mar 2024 plus 930 minutes, 15:30.
        FechaHora2DateTime = Fecha2Date(Left(FechHr, 8))
        FechaHora2DateTime = DateAdd("n", Hora2Minutos(Val(Right(FechHr, 4))), FechaHora2DateTime)
    End Function

    Public Shared Function FechaHoraSegundos2DateTime(ByVal FechHr As String) As Date
        ' Fourteen characters expected: the first twelve go through FechaHora2DateTime and the
        ' last two add seconds.
        FechaHoraSegundos2DateTime = FechaHora2DateTime(Left(FechHr, 12))
        FechaHoraSegundos2DateTime = DateAdd("s", Val(Right(FechHr, 2)), FechaHoraSegundos2DateTime)
    End Function

    Public Shared Function FechaHora2Formato(ByVal FechaHora) As String
        FechaHora2Formato = FechaHora2Formato(FechaHora.ToString())
    End Function

    Public Shared Function FechaHora2Formato(ByVal FechaHora As String) As String
        ' A zero or absent time is blanked and then trimmed away, so "20240305" alone gives
        ' "05/03/24." plus the day name and no time.
        FechaHora2Formato = Fecha2FormatoCorto(Mid(FechaHora, 1, 8), "/", "") & " " & Hora2Formato(Mid(FechaHora, 9), True, "")
        FechaHora2Formato = Trim(FechaHora2Formato)
    End Function

    Public Shared Function FechaHora2FormatoLista(ByVal FechaHora As String) As String
        If Val(Trim(FechaHora)) = 0 Then
            FechaHora2FormatoLista = ""
        Else
            ' Year first with "." separators and the time always shown: "202403051530" gives
            ' "2024.03.05." plus the day name and " 15:30".
            FechaHora2FormatoLista = Fecha2FormatoLista(Mid(FechaHora, 1, 8), ".") & " " & Hora2Formato(Mid(FechaHora, 9), False, "*")
        End If
    End Function

    Public Shared Function FechaHora2FormatoHora(ByVal FechaHora As String) As String
        FechaHora2FormatoHora = Hora2Formato(Mid(FechaHora, 9), False, "*")
    End Function

    Public Shared Function NumeroDiaSemana(ByVal fecha As Date) As Integer
        ' Monday is 1 and Sunday 7; DiaSemana relies on this numbering.
        Return Weekday(fecha, FirstDayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Tipo 0 gives one letter per day in Monday-first order, Tipo 1 and 2 the current culture's
    ''' abbreviated and full names passed through cUtilCadena.Titulo, and any other Tipo an empty
    ''' string.
    ''' </summary>
    Public Shared Function NombreDiaSemana(ByVal fecha As Long, ByVal Tipo As Integer) As String
        NombreDiaSemana = ""
        Dim aFecha As Date = Fecha2Date(fecha)
        Select Case Tipo
            Case 0
                NombreDiaSemana = Choose(Weekday(aFecha, FirstDayOfWeek.Monday), "L", "M", "X", "J", "V", "S", "D")
            Case 1
                NombreDiaSemana = cUtilCadena.Titulo(Format(aFecha, "ddd"), "")
            Case 2
                NombreDiaSemana = cUtilCadena.Titulo(Format(aFecha, "dddd"), "")
        End Select
        Return NombreDiaSemana
    End Function

    Public Shared Function DiaSemana(ByVal fecha As Date, ByVal aDia As Integer) As Long
        Dim aActual As Byte = NumeroDiaSemana(fecha)
        ' Moves within the Monday-start week to weekday aDia: Wednesday 6 Mar 2024 has aActual 3,
        ' so aDia 1 steps back to 20240304 and aDia 7 forward to 20240310.
        Dim aFecha As Date = DateAdd("d", aDia - aActual, fecha)
        Return Format(aFecha, "yyyyMMdd")
    End Function

    Public Shared Function NumeroDiasMes(ByVal fecha As Date) As Integer
        Dim Hasta As Date = DateAdd("m", 1, fecha)
        ' One month ahead, then back by that date's day number, lands on the last day of fecha's
        ' month: 15 Feb 2024 goes to 15 Mar, back 15 days to 29 Feb, giving 29.
        Hasta = DateAdd("d", Day(Hasta) * -1, Hasta)
        Return Day(Hasta)
    End Function

End Class
