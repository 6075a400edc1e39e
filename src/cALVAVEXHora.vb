''' <summary>
''' Holds a time of day in m_Fecha and uses the pCheckNull flag to tell an absent time from
''' midnight, since both share 01/01/0001 00:00. Constructors set the flag from their input, every
''' setter clears it, and ToString and IsNothing read it. For conversion, the time is put on a real
''' date (today's when its own date is 01/01/0001) and handed to cALVAVEXFechaHoraSegundos, whose
''' result is wrapped back into this type.
''' </summary>
<Serializable()> Public Class cALVAVEXHora
    Inherits cALVAVEXFechaBase
    ''' <summary>
    ''' True means no time was given; it starts True and is cleared once a value is supplied.
    ''' </summary>
    Protected pCheckNull As Boolean = True

    Public Sub New()
        ' Leaves pCheckNull True, so a default instance is empty and prints as an empty string.
        MyBase.New(1, 1, 1, 0, 0, 0)
    End Sub

    Public Sub New(ByVal LFecha As Long)
        MyBase.New(LFecha)
        ' Any Long counts as given, even one with a digit count LongFecha cannot read.
        pCheckNull = False
    End Sub

    Public Sub New(ByVal DFecha As Date)
        MyBase.New(DFecha)
        pCheckNull = False
    End Sub

    Public Sub New(ByVal aStrFecha As String)
        MyBase.New(aStrFecha)
        ' The flag follows cUtilCadena.IsNull of the text, not whether parsing worked.
        pCheckNull = cUtilCadena.IsNull(aStrFecha)
    End Sub

    Public Sub New(ByRef Obj As Object)
        MyBase.New(Obj:=Obj)
        ' A cALVAVEXFechaBase, Date or number marks the time as given; null and DBNull leave it
        ' empty.
        If Obj Is Nothing Or Obj Is DBNull.Value Then
            pCheckNull = True
        ElseIf Obj.GetType.Name.ToLower = "string" Then
            pCheckNull = cUtilCadena.IsNull(CStr(Obj))
        Else
            pCheckNull = False
        End If
    End Sub

    Public Sub New(ByVal Hora As Integer, ByVal minuto As Integer)
        ' The time sits on 01/01/0001, so New cALVAVEXHora(0, 0) holds MinValue yet is not empty:
        ' IsNothing is False and IsCeroCero is True.
        MyBase.New(1, 1, 1, Hora, minuto, 0)
        pCheckNull = False
    End Sub


    Public Shadows Property Hora() As Integer
        Get
            Return Val(m_Fecha.ToString("HH"))
        End Get
        Set(ByVal nHora As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, nHora, m_Fecha.Minute, m_Fecha.Second)
            ' Clearing the flag makes a setter call with 0 show as "00:00" rather than an empty
            ' string.
            pCheckNull = False
        End Set
    End Property


    Public Shadows Property Minuto() As Integer
        Get
            Return m_Fecha.Minute
        End Get
        Set(ByVal nmin As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, m_Fecha.Hour, nmin, m_Fecha.Second)
            pCheckNull = False
        End Set
    End Property

    Public Overrides Function ToString() As String
        If pCheckNull Then Return String.Empty
        Return m_Fecha.ToString("HH:mm")
    End Function


    Public Overrides Property Fecha() As Date
        Get
            Return MyBase.Fecha
        End Get
        Set(ByVal Value As Date)
            MyBase.Fecha = Value
            pCheckNull = False
        End Set
    End Property


    Public Overrides ReadOnly Property IsNothing() As Boolean
        Get
            ' Empty needs both MinValue and the flag, so an explicit 00:00 is not empty.
            Return MyBase.IsNothing And pCheckNull
        End Get
    End Property


    Public ReadOnly Property IsCeroCero() As Boolean
        Get
            Return MyBase.IsNothing And Not pCheckNull
        End Get
    End Property


    Protected Function ConvertToUTC_ConFecha(Year As Integer, Month As Integer, day As Integer) As cALVAVEXFechaBase
        Dim myDate As Date
        ' Copies the time of day, milliseconds included, onto the given date.
        myDate = New Date(Year, Month, day, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second, m_Fecha.Millisecond)
        ' The wrapping cALVAVEXHora is built through the Object constructor. It copies the
        ' converted date and time and clears the flag, so the converted date stays in m_Fecha.
        Return New cALVAVEXHora(New cALVAVEXFechaHoraSegundos(myDate).ConvertToUTC)
    End Function

    Public Overrides Function ConvertToUTC() As cALVAVEXFechaBase
        ' A time with no real date is placed on today's date, so the UTC offset in force today
        ' applies; e.g. 10:30 on 01/01/0001 converts as today at 10:30.
        If m_Fecha.Year = Date.MinValue.Year And m_Fecha.Month = Date.MinValue.Month And m_Fecha.Day = Date.MinValue.Day Then
            Return ConvertToUTC_ConFecha(Date.Now.Year, Date.Now.Month, Date.Now.Day)
        Else
            Return ConvertToUTC_ConFecha(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day)
        End If
    End Function

    Protected Function ConvertToTimeZone_ConFecha(Year As Integer, Month As Integer, day As Integer, TimeZone As cTimeZoneInfo) As cALVAVEXFechaBase
        Dim myDate As Date
        myDate = New Date(Year, Month, day, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second, m_Fecha.Millisecond)
        Return New cALVAVEXHora(New cALVAVEXFechaHoraSegundos(myDate).ConvertToTimeZone(TimeZone))
    End Function

    Public Overrides Function ConvertToTimeZone(ByVal TimeZone As cTimeZoneInfo) As cALVAVEXFechaBase
        If m_Fecha.Year = Date.MinValue.Year And m_Fecha.Month = Date.MinValue.Month And m_Fecha.Day = Date.MinValue.Day Then
            Return ConvertToTimeZone_ConFecha(Date.Now.Year, Date.Now.Month, Date.Now.Day, TimeZone)
        Else
            Return ConvertToTimeZone_ConFecha(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, TimeZone)
        End If
    End Function

    Protected Function ConvertToTimeZone_ConFecha(Year As Integer, Month As Integer, day As Integer, TimeZoneId As String) As cALVAVEXFechaBase
        Dim myDate As Date
        myDate = New Date(Year, Month, day, m_Fecha.Hour, m_Fecha.Minute, m_Fecha.Second, m_Fecha.Millisecond)
        Return New cALVAVEXHora(New cALVAVEXFechaHoraSegundos(myDate).ConvertToTimeZone(TimeZoneId))
    End Function

    Public Overrides Function ConvertToTimeZone(TimeZoneId As String) As cALVAVEXFechaBase
        If m_Fecha.Year = Date.MinValue.Year And m_Fecha.Month = Date.MinValue.Month And m_Fecha.Day = Date.MinValue.Day Then
            Return ConvertToTimeZone_ConFecha(Date.Now.Year, Date.Now.Month, Date.Now.Day, TimeZoneId)
        Else
            Return ConvertToTimeZone_ConFecha(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, TimeZoneId)
        End If
    End Function
End Class
