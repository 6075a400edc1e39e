''' <summary>
''' Stores a full date and time to the second in m_Fecha, shown as dd/MM/yyyy HH:mm:ss. Constructors
''' defer to cALVAVEXFechaBase, and the component properties rebuild the DateTime one field at a
''' time. The conversion overrides rewrap the base helpers' result in this type.
''' </summary>
<Serializable()> Public Class cALVAVEXFechaHoraSegundos
    Inherits cALVAVEXFechaBase

    Public Sub New()
        ' The default 01/01/0001 00:00:00 counts as empty for IsNothing.
        MyBase.New(1, 1, 1, 0, 0, 0)
    End Sub


    Public Sub New(ByVal LFecha As Long)
        ' Goes through the base LongFecha digit-count rules, so only a 14-digit value is read with
        ' seconds.
        MyBase.New(LFecha)
    End Sub

    Public Sub New(ByVal DFecha As Date)
        MyBase.New(DFecha)
    End Sub

    Public Sub New(ByVal aStrFecha As String)
        ' Parsed with the current culture and no fixed format, as the base single-string
        ' constructor does.
        MyBase.New(aStrFecha)
    End Sub

    Public Sub New(ByRef Obj As Object)
        MyBase.New(Obj:=Obj)
    End Sub

    Public Sub New(ByVal anio As Integer, ByVal Mes As Integer, ByVal dia As Integer, ByVal Hora As Integer, ByVal minuto As Integer, ByVal segundo As Integer)
        MyBase.New(anio, Mes, dia, Hora, minuto, segundo)
    End Sub


    Public Shadows Property Dia() As Integer
        Get
            Return m_Fecha.Day
        End Get
        Set(ByVal Ndia As Integer)
            ' Changing one field keeps the others. A result that is not a valid date, e.g. Mes = 2
            ' while Dia is 31, throws ArgumentOutOfRangeException.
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
            ' Read through the 24-hour "HH" format, so 23:15:00 gives 23.
            Return Val(m_Fecha.ToString("HH"))
        End Get
        Set(ByVal nHora As Integer)
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, nHora, m_Fecha.Minute, m_Fecha.Second)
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
            ' Seconds outside 0 to 59 throw ArgumentOutOfRangeException from the Date constructor.
            m_Fecha = New Date(m_Fecha.Year, m_Fecha.Month, m_Fecha.Day, m_Fecha.Hour, m_Fecha.Minute, nseg)
        End Set
    End Property


    Public Overrides Function ToString() As String
        ' Unlike the other subclasses, this ToString hides no part of the stored value.
        Return m_Fecha.ToString("dd/MM/yyyy HH:mm:ss")
    End Function

    Public Shared Shadows Function Today() As cALVAVEXFechaHoraSegundos
        ' The result has time 00:00:00.
        Return New cALVAVEXFechaHoraSegundos(Date.Today)
    End Function

    ''' <summary>
    ''' Returns this type, which keeps the full date and time after conversion; cALVAVEXHora relies
    ''' on that.
    ''' </summary>
    Public Overrides Function ConvertToUTC() As cALVAVEXFechaBase
        Return New cALVAVEXFechaHoraSegundos(pConvertToUTC())
    End Function

    Public Overrides Function ConvertToTimeZone(ByVal TimeZone As cTimeZoneInfo) As cALVAVEXFechaBase
        Return New cALVAVEXFechaHoraSegundos(pConvertToTimeZone(TimeZone))
    End Function

    Public Overrides Function ConvertToTimeZone(TimeZoneId As String) As cALVAVEXFechaBase
        Return New cALVAVEXFechaHoraSegundos(pConvertToTimeZone(TimeZoneId))
    End Function
End Class
