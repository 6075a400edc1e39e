''' <summary>
''' Time zones read from the registry that stubs/TimeZoneRegistry fills (.ci/run runs it first).
''' </summary>
Public Class ZonaHorariaTests

    ''' <summary>
    ''' Create gives Nothing when the id has no registry entry; the message says how to fill the
    ''' registry.
    ''' </summary>
    Private Shared Function Zona(ByVal Id As String) As cTimeZoneInfo
        Dim Z As cTimeZoneInfo = cTimeZoneInfo.Create(Id)
        Assert.True(Z IsNot Nothing, "No registry entry for " & Id & ": run stubs/TimeZoneRegistry first, as .ci/run does.")
        Return Z
    End Function

    ''' <summary>
    ''' The system's own Madrid zone is the reference for conversions by the Romance zone.
    ''' </summary>
    Private Shared ReadOnly Madrid As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Europe/Madrid")

    ''' <summary>
    ''' Expected UTC hour for local noon: Romance is UTC+1 in January (11) and UTC+2 in July (10);
    ''' Sydney is UTC+11 in January (1) and UTC+10 in July (2).
    ''' </summary>
    <Theory>
    <InlineData("Romance Standard Time", 7, 10)>
    <InlineData("Romance Standard Time", 1, 11)>
    <InlineData("AUS Eastern Standard Time", 1, 1)>
    <InlineData("AUS Eastern Standard Time", 7, 2)>
    Public Sub NoonInAZoneToUtcAndBack(ByVal Id As String, ByVal Mes As Integer, ByVal HoraUtc As Integer)
        Dim Z As cTimeZoneInfo = Zona(Id)
        ' January uses the 15th and other months the 1st, all in 2024.
        Dim Mediodia As New Date(2024, Mes, If(Mes = 1, 15, 1), 12, 0, 0)
        Dim Utc As Date = Z.ConvertTimeZoneDateToUTC(Mediodia)
        Assert.Equal(Mediodia.Date.AddHours(HoraUtc), Utc)
        ' Converting back must return the original noon exactly.
        Assert.Equal(Mediodia, Z.ConvertUTCToTimeZoneDate(Utc))
    End Sub

    ''' <summary>
    ''' Every half hour of 2024, on the days the clocks change too, converts as the machine's own
    ''' zones convert it; ambiguous and skipped local times aside, and the instant daylight time
    ''' starts stays standard time.
    ''' </summary>
    <Theory>
    <InlineData("Romance Standard Time", "Europe/Madrid")>
    <InlineData("AUS Eastern Standard Time", "Australia/Sydney")>
    Public Sub EveryHalfHourOfAYearConvertsAsTheSystemDoes(ByVal Id As String, ByVal Sistema As String)
        Dim Z As cTimeZoneInfo = Zona(Id)
        Dim Tz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(Sistema)
        ' 366 days of 48 half hours each, 17568 steps, covers leap year 2024.
        For Media As Integer = 0 To 366 * 48 - 1
            Dim Momento As Date = New Date(2024, 1, 1).AddMinutes(30 * Media)
            ' Ambiguous and skipped local times are excluded, since no single UTC answer is
            ' compared for them.
            If Not Tz.IsAmbiguousTime(Momento) AndAlso Not Tz.IsInvalidTime(Momento) Then
                Assert.True(TimeZoneInfo.ConvertTimeToUtc(Momento, Tz) = Z.ConvertTimeZoneDateToUTC(Momento), "local " & Momento.ToString("s"))
            End If
            Dim EnZona As Date = TimeZoneInfo.ConvertTimeFromUtc(Momento, Tz)
            ' When the tick before the local result falls in the skipped gap, the result is the
            ' first instant after the jump, and that one is not compared.
            If Not Tz.IsInvalidTime(EnZona.AddTicks(-1)) Then
                Assert.True(EnZona = Z.ConvertUTCToTimeZoneDate(Momento), "UTC " & Momento.ToString("s"))
            End If
        Next
    End Sub

    <Fact>
    Public Sub TransitionRulesFindTheirSunday()
        Dim Z As cTimeZoneInfo = Zona("Romance Standard Time")
        ' Day 2 with DayOfWeek 0 asks for the second Sunday; March 2026 starts on a Sunday, so it
        ' is the 8th.
        Dim Segundo As New cTimeZoneInfo.SystemTime With {.Month = 3, .DayOfWeek = 0, .Day = 2, .Hour = 2}
        Assert.Equal(New Date(2026, 3, 8, 2, 0, 0), Z.GetEstimateDate(2026, Segundo))
        ' Day 5 means the last such weekday: October 2024's last Sunday is the 27th.
        Dim Ultimo As New cTimeZoneInfo.SystemTime With {.Month = 10, .DayOfWeek = 0, .Day = 5, .Hour = 3}
        Assert.Equal(New Date(2024, 10, 27, 3, 0, 0), Z.GetEstimateDate(2024, Ultimo))
        ' DayOfWeek left unset counts as Sunday; 31 March 2024 is that month's last Sunday.
        Assert.Equal(New Date(2024, 3, 31, 3, 0, 0), Z.GetEstimateDate(2024, New cTimeZoneInfo.SystemTime With {.Month = 3, .Day = 5, .Hour = 3}))
        ' A SystemTime with no fields set gives Date.MinValue.
        Assert.Equal(Date.MinValue, Z.GetEstimateDate(2024, New cTimeZoneInfo.SystemTime))
    End Sub

    <Fact>
    Public Sub TheMachinesZoneAndTheUsersZone()
        ' LocalTimeZoneId keeps the system id as is, while LocalTimeZoneInfo's Id is lower-cased.
        Assert.Equal(TimeZoneInfo.Local.Id, cTimeZoneInfo.LocalTimeZoneId)
        Assert.Equal(TimeZoneInfo.Local.Id.ToLower, cTimeZoneInfo.LocalTimeZoneInfo.Id)
        Dim EnMadrid As New cALVAVEXFechaHora(2024, 7, 1, 12, 0)
        Dim Local As Date = TimeZoneInfo.ConvertTime(EnMadrid.Fecha, Madrid, TimeZoneInfo.Local)
        Dim EnSistema As cALVAVEXFechaHora = cTimeZoneInfo.TimeZoneUsuario_A_TimezoneSistema(EnMadrid, Zona("Romance Standard Time"))
        Assert.Equal(Local, EnSistema.Fecha)
        Assert.Equal(EnMadrid.Fecha, cTimeZoneInfo.TimezoneSistema_A_TimeZoneUsuario(EnSistema, Zona("Romance Standard Time")).Fecha)
        ' An empty date stays empty on conversion, and Nothing converts to Nothing.
        Assert.True(cTimeZoneInfo.TimeZoneUsuario_A_TimezoneSistema(New cALVAVEXFecha, Zona("Romance Standard Time")).IsNothing)
        Assert.Null(cTimeZoneInfo.TimezoneSistema_A_TimeZoneUsuario(Nothing, Zona("Romance Standard Time")))

        ' An opened PostgreSQL connection reports the machine's zone with its lower-cased id; it
        ' is closed afterwards.
        Dim BD As cbasedatos = Db.AbrirPg()
        Assert.Equal(TimeZoneInfo.Local.Id.ToLower, BD.TimeZone.Id)
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub EachDateClassConvertsAndKeepsItsKind()
        Dim Momento As New Date(2024, 7, 1, 12, 30, 15)
        Dim EnMadrid As Date = TimeZoneInfo.ConvertTime(Momento, TimeZoneInfo.Local, Madrid)
        Assert.IsType(Of cALVAVEXFecha)(New cALVAVEXFecha(Momento).ConvertToTimeZone("Romance Standard Time"))
        Assert.Equal(EnMadrid, New cALVAVEXFechaHora(Momento).ConvertToTimeZone(Zona("Romance Standard Time")).Fecha)
        Dim Utc As cALVAVEXFechaBase = New cALVAVEXFechaHoraSegundos(Momento).ConvertToUTC
        Assert.IsType(Of cALVAVEXFechaHoraSegundos)(Utc)
        ' Momento has no Kind set, so ToUniversalTime reads it as machine local time, matching
        ' ConvertToUTC.
        Assert.Equal(Momento.ToUniversalTime, Utc.Fecha)
        Dim Hora As cALVAVEXFechaBase = New cALVAVEXHora(12, 30).ConvertToTimeZone("Romance Standard Time")
        Assert.IsType(Of cALVAVEXHora)(Hora)
        ' A time-only value converts as today's date at 12:30 and is compared as HH:mm text.
        Assert.Equal(TimeZoneInfo.ConvertTime(Date.Today.AddHours(12.5), TimeZoneInfo.Local, Madrid).ToString("HH:mm"), Hora.ToString)
    End Sub

End Class
