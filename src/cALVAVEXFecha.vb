''' <summary>
''' Wraps a DateTime as a date-only value. Every constructor hands off to cALVAVEXFechaBase, and the
''' component properties rebuild the shared m_Fecha field. ToString shows only dd/MM/yyyy, while any
''' time stays stored. The conversion overrides call the base's protected helpers and rewrap the
''' result, so the date-only format survives conversion.
''' </summary>
<Serializable()> Public Class cALVAVEXFecha
    Inherits cALVAVEXFechaBase

    Public Sub New()
        ' 01/01/0001 00:00:00 equals DateTime.MinValue, so a default instance reports IsNothing as
        ' True.
        MyBase.New(1, 1, 1, 0, 0, 0)
    End Sub

    Public Sub New(ByVal LFecha As cALVAVEXFecha)
        MyBase.New(LFecha)
    End Sub

    Public Sub New(ByVal LFecha As Long)
        MyBase.New(LFecha)
    End Sub

    Public Sub New(ByVal DFecha As Date)
        MyBase.New(DFecha)
    End Sub

    ''' <summary>
    ''' Since aCultureInfo defaults to Nothing, aFormat has no effect unless a culture is also
    ''' passed.
    ''' </summary>
    Public Sub New(ByVal aStrFecha As String, Optional ByVal aFormat As String = "dd/MM/yyyy", Optional ByVal aCultureInfo As System.Globalization.CultureInfo = Nothing)
        MyBase.New(aStrFecha, aFormat, aCultureInfo)
    End Sub

    Public Sub New(ByRef Obj As Object, Optional ByVal aFormat As String = "dd/MM/yyyy", Optional ByVal aCultureInfo As System.Globalization.CultureInfo = Nothing)
        MyBase.New(Obj:=Obj, aFormat:=aFormat, aCultureinfo:=aCultureInfo)
    End Sub

    Public Sub New(ByVal anio As Integer, ByVal Mes As Integer, ByVal dia As Integer, Optional ByVal hora As Integer = 0, Optional ByVal minuto As Integer = 0, Optional ByVal segundo As Integer = 0)
        MyBase.New(anio, Mes, dia, hora, minuto, segundo)
    End Sub

    Public Shadows Property Dia() As Integer
        Get
            Return m_Fecha.Day
        End Get
        Set(ByVal Ndia As Integer)
            ' Each setter rebuilds the whole Date and keeps the other fields. An impossible
            ' combination such as Dia = 31 while Mes is 4 throws ArgumentOutOfRangeException, and
            ' m_Fecha keeps its old value.
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, Ndia, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second)
        End Set
    End Property

    Public Shadows Property Mes() As Integer
        Get
            Return m_Fecha.Month
        End Get
        Set(ByVal Nmes As Integer)
            m_Fecha = New Date(m_Fecha.Year, Nmes, m_Fecha.Day, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second)
        End Set
    End Property

    Public Shadows Property Anio() As Integer
        Get
            Return m_Fecha.Year
        End Get
        Set(ByVal NAnio As Integer)
            m_Fecha = New Date(NAnio, m_Fecha.Month, m_Fecha.Day, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second)
        End Set
    End Property

    Public Shadows Property Hora() As Integer
        Get
            ' Hora is read through the 24-hour "HH" format, so 14:05 gives "14" and Val returns
            ' 14.
            Return Val(m_Fecha.ToString("HH"))
        End Get
        Set(ByVal NHora As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, NHora, m_Fecha.Minute, m_Fecha.Second)
        End Set
    End Property

    Public Shadows Property Minuto() As Integer
        Get
            Return m_Fecha.Minute
        End Get
        Set(ByVal nmin As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, m_Fecha.Hour, nmin, m_Fecha.Second)
        End Set
    End Property

    Public Shadows Property Segundo() As Integer
        Get
            Return m_Fecha.Second
        End Get
        Set(ByVal nseg As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, m_Fecha.Hour, m_Fecha.Minute, nseg)
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Hours, minutes and seconds stay in m_Fecha but are not shown; they still take part in
        ' the UTC and time zone conversions.
        Return m_Fecha.ToString("dd/MM/yyyy")
    End Function

    Public Shared Shadows Function Today() As cALVAVEXFecha
        ' Date.Today carries midnight as its time.
        Return New cALVAVEXFecha(Date.Today)
    End Function

    ''' <summary>
    ''' Returns cALVAVEXFecha so the result keeps the dd/MM/yyyy ToString.
    ''' </summary>
    Public Overrides Function ConvertToUTC() As cALVAVEXFechaBase
        Return New cALVAVEXFecha(pConvertToUTC())
    End Function

    ''' <summary>
    ''' Both overloads convert from the machine's current zone through the base helpers and return a
    ''' cALVAVEXFecha.
    ''' </summary>
    Public Overrides Function ConvertToTimeZone(ByVal TimeZone As cTimeZoneInfo) As cALVAVEXFechaBase
        Return New cALVAVEXFecha(pConvertToTimeZone(TimeZone))
    End Function

    Public Overrides Function ConvertToTimeZone(ByVal TimeZoneId As String) As cALVAVEXFechaBase
        Return New cALVAVEXFecha(pConvertToTimeZone(TimeZoneId))
    End Function
End Class
