''' <summary>
''' Dates, times and durations as the cALVAVEX classes and cUtilFechaHora keep them, and culture codes.
''' </summary>
Public Class FechaTests

    <Fact>
    Public Sub ADateFromTextNumbersDatesAndDatabaseValues()
        ' The overload with an explicit format and culture reads "15/01/2024" day first as 15
        ' January 2024.
        Assert.Equal(New Date(2024, 1, 15), New cALVAVEXFecha("15/01/2024", "dd/MM/yyyy", New Globalization.CultureInfo("es-ES")).Fecha)
        Using New Cultura("es-ES")
            ' A one-digit month in the text is accepted and written back padded, so "15/1/2024"
            ' prints as "15/01/2024".
            Assert.Equal("15/01/2024", New cALVAVEXFecha("15/1/2024").ToString)
        End Using
        Using New Cultura("")
            ' A Long is read as yyyyMMdd, so 20240115 is 15 January 2024. A boxed Integer takes
            ' the same path, and 20240229 is valid because 2024 is a leap year.
            Assert.Equal("15/01/2024", New cALVAVEXFecha(20240115L).ToString)
            Assert.Equal("29/02/2024", New cALVAVEXFecha(CObj(20240229)).ToString)
        End Using
        ' LongFecha keeps only the date digits, so the 08:00 time is dropped.
        Assert.Equal(20240115L, New cALVAVEXFecha(New Date(2024, 1, 15, 8, 0, 0)).LongFecha)
        Assert.True(New cALVAVEXFecha(CObj(DBNull.Value)).IsNothing)
        Assert.True(New cALVAVEXFecha().IsNothing)
        Assert.Equal("31/12/2023", New cALVAVEXFecha(2023, 12, 31).ToString)
        Assert.Equal(Date.Today, cALVAVEXFecha.Today.Fecha)
    End Sub

    <Fact>
    Public Sub DateAndTimeToTheMinuteAndToTheSecond()
        Using New Cultura("")
            ' Twelve digits are read as yyyyMMddHHmm and print to the minute. The Segundos class
            ' takes fourteen digits and prints seconds too.
            Assert.Equal("15/01/2024 10:30", New cALVAVEXFechaHora(202401151030L).ToString)
            Assert.Equal("15/01/2024 10:30:45", New cALVAVEXFechaHoraSegundos(20240115103045L).ToString)
        End Using
        Assert.Equal("29/02/2024 23:59", New cALVAVEXFechaHora(2024, 2, 29, 23, 59).ToString)
    End Sub

    <Fact>
    Public Sub ATimeOfDayTellsUnsetFromMidnight()
        ' A time keeps "unset" apart from midnight. No value or an empty string is unset, while
        ' "00:00" is set and IsCeroCero.
        Assert.True(New cALVAVEXHora().IsNothing)
        Assert.True(New cALVAVEXHora("").IsNothing)
        Dim Medianoche As New cALVAVEXHora("00:00")
        Assert.False(Medianoche.IsNothing)
        Assert.True(Medianoche.IsCeroCero)
        Assert.Equal("00:00", Medianoche.ToString)
        Assert.True(New cALVAVEXHora(0, 0).IsCeroCero)
        ' 930 is read as hour 9 and minute 30 and printed with a leading zero.
        Dim Hora As New cALVAVEXHora(930L)
        Assert.Equal("09:30", Hora.ToString)
        Assert.False(Hora.IsCeroCero)
        Assert.Equal("", New cALVAVEXHora().ToString)
        ' Time2Hora writes the first hour past midnight with one or two digits.
        Assert.Equal("00:45", New cALVAVEXHora(CLng(cUtilFechaHora.Time2Hora(New Date(1, 1, 1, 0, 45, 0)))).ToString)
        ' Four digits without a colon are read as HHmm, so "0045" gives minute 45.
        Assert.Equal(45, New cALVAVEXHora("0045").Minuto)
        Assert.True(New cALVAVEXHora(0L).IsCeroCero)
    End Sub

    <Fact>
    Public Sub DatabaseValuesToDateAndBack()
        Using New Cultura("es-ES")
            ' Obj2DateTime accepts text, a yyyyMMddHHmm Long (202401151030 is 10:30 on 15 January)
            ' and DBNull, which becomes Date.MinValue.
            Assert.Equal(New Date(2024, 1, 15), cALVAVEXFechaBase.Obj2DateTime("15/01/2024"))
        End Using
        Assert.Equal(New Date(2024, 1, 15, 10, 30, 0), cALVAVEXFechaBase.Obj2DateTime(202401151030L))
        Assert.Equal(Date.MinValue, cALVAVEXFechaBase.Obj2DateTime(DBNull.Value))
        Dim F As New cALVAVEXFechaBase(New Date(2024, 3, 5, 17, 45, 0))
        Assert.Equal(20240305L, F.LongFecha)
        ' Truncar drops the 17:45 time. Assigning yyyyMMdd text to StrFecha replaces the date.
        Assert.Equal(New Date(2024, 3, 5), F.Truncar)
        F.StrFecha = "20240306"
        Assert.Equal(New Date(2024, 3, 6), F.Fecha)
        Assert.True(cALVAVEXFechaBase.IsNothingOrNull(Nothing))
        Assert.True(cALVAVEXFechaBase.IsNothingOrNull(New cALVAVEXFechaHora()))
        Assert.False(cALVAVEXFechaBase.IsNothingOrNull(F))
    End Sub

    <Fact>
    Public Sub ADurationFromPartsOrANumber()
        ' The fifth part is minutes, so (0,0,0,0,5) is five minutes. A duration of all zeros
        ' counts as unset.
        Dim Cinco As New cALVAVEXTimeSpan(0, 0, 0, 0, 5)
        Assert.Equal(TimeSpan.FromMinutes(5), Cinco.TimeSpan)
        Assert.True(New cALVAVEXTimeSpan(0, 0, 0, 0, 0).IsNothing)
        Assert.True(cALVAVEXTimeSpan.IsNothingOrNull(Nothing))

        ' 10203 is read from its last digit pairs as 1 day, 2 hours and 3 minutes. StrTimeSpan
        ' pads it to twelve digits, and ToXML writes colon-separated fields.
        Dim Largo As New cALVAVEXTimeSpan(10203L)
        Assert.Equal(New TimeSpan(1, 2, 3, 0), Largo.TimeSpan)
        Assert.Equal("000000010203", Largo.StrTimeSpan)
        Assert.Equal(10203L, Largo.LongTimeSpan)
        Assert.Equal("0000:00:01:02:03:00", Largo.ToXML)
        Assert.False(cALVAVEXTimeSpan.IsNothingOrNull(Largo))
    End Sub

    <Fact>
    Public Sub DayNumbersAndMinutesUnderAnyCulture()
        Using New Cultura("en-US")
            Assert.Equal(New Date(2024, 3, 15), cUtilFechaHora.Fecha2Date(20240315))
            ' An impossible day such as 30 February gives Date.MinValue instead of an error.
            Assert.Equal(Date.MinValue, cUtilFechaHora.Fecha2Date(20240230))
            ' Before 31 March, the previous month starts on 1 February. From 1 March to 15 March
            ' is 14 days.
            Assert.Equal(20240201L, cUtilFechaHora.PrimerDiaMesAnterior(20240331))
            Assert.Equal(20240301L, cUtilFechaHora.PrimerDiaMesActual(20240315))
            Assert.Equal(14L, cUtilFechaHora.DiasDiferencia(20240315, 20240301))
            ' From 10:30 on 15 January to 10:45 on 16 January is 1440 + 15 = 1455 minutes. The
            ' text form names each unit after a leading space.
            Assert.Equal(1455L, cUtilFechaHora.DiferenciaEntreFechaHorasEnMinutos("202401151030", "202401161045"))
            Assert.Equal(" 1 mes 1 dia 1 hora 1 minuto", cUtilFechaHora.DiferenciaEntreFechaHoras("202401151030", "202402161131"))
            Assert.Equal("15/03/24", cUtilFechaHora.Fecha2FormatoCorto(20240315).Substring(0, 8))
        End Using
        Assert.Equal(20240305L, cUtilFechaHora.Formato2Fecha("2024/3/5"))
        ' 6 March 2024 is a Wednesday, and day 1 of its week gives Monday 4 March.
        Assert.Equal(20240304L, cUtilFechaHora.DiaSemana(New Date(2024, 3, 6), 1))
        Assert.Equal(29, cUtilFechaHora.NumeroDiasMes(New Date(2024, 2, 10)))
        Assert.Equal("09:30", cUtilFechaHora.Hora2Formato(930))
        ' 930 as hhmm is 9 × 60 + 30 = 570 minutes. 125 minutes print as "2:05" and read back as
        ' "125".
        Assert.Equal(570L, cUtilFechaHora.Hora2Minutos(930))
        Assert.Equal("2:05", cUtilFechaHora.Minutos2Formato(125))
        Assert.Equal("125", cUtilFechaHora.Formato2Minutos("2:05"))
        ' 1501 = 1440 + 60 + 1 gives one of each unit. 2883 = 2 × 1440 + 3 has no hours, so they
        ' are left out, and here the counts print with two digits.
        Assert.Equal("1 dia 1 hora 1 minuto", cUtilFechaHora.Minutos2FormatoBonito(1501))
        Assert.Equal("02 dias 03 minutos", cUtilFechaHora.Minutos2FormatoBonito(2883))
        Dim Antes As String = cUtilFechaHora.DateTime2FechaHora(Date.Now)
        ' The current time is read between two samples of Date.Now, so it equals one of them even
        ' if the minute turns over in between.
        Assert.Contains(cUtilFechaHora.Ahora2FechaHora, {Antes, cUtilFechaHora.DateTime2FechaHora(Date.Now)})
    End Sub

    <Fact>
    Public Sub CultureCodesGiveTheirNames()
        ' Codes are trimmed and compared without regard to case. A language alone, such as "es",
        ' is rejected.
        Assert.True(cUtilCulture.EsCulturaValida(" ES-es "))
        Assert.False(cUtilCulture.EsCulturaValida("es"))
        Assert.Equal("¬Colombia", cUtilCulture.GetZoneNameXCode("es-CO"))
        Assert.Equal("", cUtilCulture.GetZoneNameXCode("xx-ZZ"))
        Assert.Equal("¬Inglés", cUtilCulture.GetLanguajeNameXCode("EN-us"))
        ' Language and region are joined inside [%…%] brackets. For div the language part is the
        ' code itself, and an unknown region empties the whole result.
        Assert.Equal("[%¬Español%]-[%¬España%]", cUtilCulture.GetCultureNameXCode("es-es"))
        Assert.Equal("[%¬div%]-[%¬Maldivas%]", cUtilCulture.GetCultureNameXCode("div-mv"))
        Assert.Equal("", cUtilCulture.GetCultureNameXCode("es-xx"))
    End Sub

End Class
