' Holds a duration in two forms: a TimeSpan and zero-padded year, month, day, hour and minute
' text. Building from parts, from a 12-digit string or from an Int64 all pass through Inicializa,
' which sets both forms together. The TimeSpan constructor and setter change only the span.
' ToString, ToXML and LongTimeSpan read the text, while IsNothing and IsNothingOrNull look only at
' the span's ticks.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Drawing.Image
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging

<System.Serializable()> Public Class cALVAVEXTimeSpan

    ''' <summary>
    ''' Zero ticks here is what IsNothing treats as empty.
    ''' </summary>
    Protected m_TimeSpan As TimeSpan

    ''' <summary>
    ''' Text parts keep these zero defaults until Inicializa rewrites them.
    ''' </summary>
    Protected StrMin As String = "00"
    Protected StrHou As String = "00"
    Protected StrDay As String = "00"
    Protected StrMes As String = "00"
    Protected StrAno As String = "0000"

    Public Sub New(ByVal LTime As cALVAVEXTimeSpan)
        MyBase.New()
        ' A Nothing source leaves the zero span and default text.
        If LTime Is Nothing Then
        Else
            m_TimeSpan = LTime.m_TimeSpan
            StrMin = LTime.StrMin
            StrHou = LTime.StrHou
            StrDay = LTime.StrDay
            StrMes = LTime.StrMes
            StrAno = LTime.StrAno
        End If

    End Sub

    Public Sub New(ByVal LTimeSpan As Int64)
        MyBase.New()
        ' Goes through the string setter, so 102030405 reads as 1 year, 2 months, 3 days, 4 hours
        ' and 5 minutes.
        LongTimeSpan = LTimeSpan
    End Sub


    Public Sub New(ByVal aTimeSpan As TimeSpan)
        MyBase.New()
        ' The text stays at its defaults, so ToString, ToXML and LongTimeSpan do not reflect this
        ' span.
        m_TimeSpan = aTimeSpan
    End Sub

    Public Sub New(ByVal aStrTimeSpan As String)
        MyBase.New()
        StrTimeSpan = aStrTimeSpan
    End Sub

    Public Sub New(Optional ByVal anios As Integer = 0, Optional ByVal Meses As Integer = 0, Optional ByVal dias As Integer = 0, Optional ByVal Horas As Integer = 0, Optional ByVal minutos As Integer = 0, Optional ByVal segundos As Integer = 0)
        MyBase.New()
        Inicializa(anios, Meses, dias, Horas, minutos, segundos)
    End Sub


    Public Sub Inicializa(Optional ByVal anios As Integer = 0, Optional ByVal Meses As Integer = 0, Optional ByVal dias As Integer = 0, Optional ByVal Horas As Integer = 0, Optional ByVal minutos As Integer = 0, Optional ByVal segundos As Integer = 0)
        ' Years and months are measured from the current date, so their length in ticks
        ' depends on when this runs; seconds count in the span but not in the text.
        ' Now is read once, so the span holds exactly the parts given.
        Dim Desde As DateTime = DateTime.Now
        Dim lFecha As DateTime = Desde
        lFecha = lFecha.AddYears(anios)
        lFecha = lFecha.AddMonths(Meses)
        lFecha = lFecha.AddDays(dias)
        lFecha = lFecha.AddHours(Horas)
        lFecha = lFecha.AddMinutes(minutos)
        lFecha = lFecha.AddSeconds(segundos)
        m_TimeSpan = lFecha - Desde
        StrMin = minutos.ToString
        StrHou = Horas.ToString
        StrDay = dias.ToString
        StrMes = Meses.ToString
        StrAno = anios.ToString
        ' Left-pads to two digits, or four for years; a part already longer, such as 100 minutes
        ' or year 10000, gives a negative Substring length and throws ArgumentOutOfRangeException.
        StrMin = ("00".Substring(0, 2 - StrMin.Length)) & StrMin
        StrHou = ("00".Substring(0, 2 - StrHou.Length)) & StrHou
        StrDay = ("00".Substring(0, 2 - StrDay.Length)) & StrDay
        StrMes = ("00".Substring(0, 2 - StrMes.Length)) & StrMes
        StrAno = ("0000".Substring(0, 4 - StrAno.Length)) & StrAno
    End Sub

    Public ReadOnly Property ToXML() As String
        Get
            ' Fixed year:month:day:hour:minute:second layout with seconds always 00, e.g.
            ' 0001:02:03:04:05:00.
            ToXML = StrAno & ":" & _
            StrMes & ":" & _
            StrDay & ":" & _
            StrHou & ":" & _
            StrMin & ":" & _
            "00"
        End Get

    End Property

    Public Property LongTimeSpan() As Int64
        Get
            ' Parses the joined text, so leading zeros drop: 000102030405 becomes 102030405.
            LongTimeSpan = CLng(StrTimeSpan)
        End Get
        Set(ByVal Value As Int64)
            StrTimeSpan = Value.ToString
        End Set
    End Property

    Public Property StrTimeSpan() As String
        Get
            StrTimeSpan = ToString("")
        End Get
        Set(ByVal Value As String)
            Dim Smin, SHou, sday, sMes, Sanio
            ' The span is cleared first, so input with a non-numeric part leaves zero ticks while
            ' the text parts keep their earlier values.
            m_TimeSpan = New System.TimeSpan
            ' Short input is padded to 12 characters and split from the right: the last eight give
            ' minutes, hours, days and months, and everything before them is the year.
            If Value.Length < 12 Then Value = ("000000000000".Substring(0, 12 - Value.Length)) & Value
            Smin = Value.Substring(Value.Length - 2, 2)
            SHou = Value.Substring(Value.Length - 4, 2)
            sday = Value.Substring(Value.Length - 6, 2)
            sMes = Value.Substring(Value.Length - 8, 2)
            Sanio = Value.Substring(0, Value.Length - 8)
            If (IsNumeric(Smin) And IsNumeric(SHou) And IsNumeric(sday) And IsNumeric(sMes) And IsNumeric(Sanio)) Then
                Inicializa(Int(Sanio), Int(sMes), Int(sday), Int(SHou), Int(Smin), 0)
            End If
        End Set
    End Property

    Public Property TimeSpan() As TimeSpan
        Get
            Return m_TimeSpan
        End Get
        Set(ByVal Value As TimeSpan)

            m_TimeSpan = Value
        End Set
    End Property

    Public Shared Function IsNothingOrNull(ByVal F As cALVAVEXTimeSpan) As Boolean
        ' True for a null reference or a zero-length span, e.g. after a failed string parse.
        IsNothingOrNull = F Is Nothing OrElse F.IsNothing
    End Function

    Public ReadOnly Property IsNothing() As Boolean
        Get
            IsNothing = m_TimeSpan.Ticks = 0
        End Get
    End Property

    ''' <summary>
    ''' The format argument is ignored; the result is the unseparated text, e.g. 000102030405.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String) As String
        ToString = StrAno & StrMes & StrDay & StrHou & StrMin
    End Function

End Class
