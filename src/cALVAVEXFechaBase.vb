''' <summary>
''' Holds one DateTime and turns longs, strings, objects and component values into it, with
''' DateTime.MinValue standing for no date. Constructors and the StrFecha and LongFecha setters all
''' write the protected m_Fecha, which subclasses also change directly. StrFecha falls back to
''' LongFecha for numeric text, and LongFecha chooses a cUtilFechaHora parser by digit count.
''' Subclasses change display and component access and override the public conversions, which all go
''' through pConvertToUTC.
''' </summary>
<Serializable()> Public Class cALVAVEXFechaBase
    ''' <summary>
    ''' MinValue is the empty marker checked by IsNothing, so a real 01/01/0001 00:00:00 cannot be
    ''' told apart from no date.
    ''' </summary>
    Protected m_Fecha As DateTime

    Public Sub New(ByVal LFecha As cALVAVEXFechaBase)
        ' Nothing for a DateTime is MinValue, so each constructor starts empty before trying to
        ' fill the field.
        m_Fecha = Nothing
        ' A null argument leaves the instance empty instead of throwing.
        If Not LFecha Is Nothing Then m_Fecha = LFecha.Fecha
    End Sub

    Public Sub New(ByVal LFecha As Long)
        m_Fecha = Nothing
        Me.LongFecha = LFecha
    End Sub

    Public Sub New(ByVal DFecha As DateTime)
        m_Fecha = Nothing
        m_Fecha = DFecha
    End Sub

    Public Sub New(ByVal aStrFecha As String)
        m_Fecha = Nothing
        Me.StrFecha("dd/MM/yyyy") = aStrFecha
    End Sub

    Public Sub New(ByVal aStrFecha As String, ByVal aFormat As String, ByVal aCultureinfo As System.Globalization.CultureInfo)
        m_Fecha = Nothing
        Me.StrFecha(aFormat, aCultureinfo) = aStrFecha
    End Sub

    ''' <summary>
    ''' With every argument omitted the result is 01/01/0001 00:00:00, that is, empty.
    ''' </summary>
    Public Sub New(Optional ByVal anio As Integer = 1, Optional ByVal Mes As Integer = 1, Optional ByVal dia As Integer = 1, _
                   Optional ByVal Hora As Integer = 0, Optional ByVal minuto As Integer = 0, Optional ByVal segundo As Integer = 0)

        m_Fecha = Nothing
        m_Fecha = New Date(anio, Mes, dia, Hora, minuto, segundo)
    End Sub

    Public Sub New(ByRef Obj As Object, Optional ByVal aFormat As String = "dd/MM/yyyy", Optional ByVal aCultureinfo As System.Globalization.CultureInfo = Nothing)
        m_Fecha = Nothing
        ' The checks run in order. Strings go to StrFecha before IsDate can read them, so the
        ' caller's format applies; only then are Date and numeric values tried, and a number such
        ' as 20240115 reaches LongFecha. Anything else stays empty.
        If Obj Is Nothing Or Obj Is DBNull.Value Then
            m_Fecha = Nothing
        ElseIf TypeOf Obj Is cALVAVEXFechaBase Then
            m_Fecha = CType(Obj, cALVAVEXFechaBase).Fecha
        ElseIf Obj.GetType.Name.ToLower = "string" Then
            Me.StrFecha(aFormat, aCultureinfo) = CStr(Obj)
        ElseIf IsDate(Obj) Then
            m_Fecha = CDate(Obj)
        ElseIf IsNumeric(Obj) Then
            Me.LongFecha = CLng(Obj)
        Else
            m_Fecha = Nothing
        End If
    End Sub

    Public Shared Function Obj2DateTime(ByRef Obj As Object) As Date
        ' Unconvertible input yields DateTime.MinValue instead of an exception.
        Return New cALVAVEXFechaBase(Obj:=Obj).Fecha
    End Function

    ''' <summary>
    ''' The setter picks the parser by digit count: 1-4 as a time (HHmm, as Time2Hora writes it, so
    ''' 45 is 00:45), 6-8 as a date, 12 as date with hour and minute, 14 with seconds. Other lengths
    ''' leave it empty. 20240115 has 8 digits.
    ''' </summary>
    Public Property LongFecha() As Long
        Get
            Return [cUtilFechaHora].Date2Fecha(m_Fecha)
        End Get
        Set(ByVal Fecha As Long)

            Select Case (Fecha.ToString.Length)
                Case 1, 2, 3, 4
                    m_Fecha = cUtilFechaHora.Hora2Time(Fecha)
                Case 6
                    m_Fecha = cUtilFechaHora.Fecha2Date(Fecha)
                Case 7
                    m_Fecha = cUtilFechaHora.Fecha2Date(Fecha)
                Case 8
                    m_Fecha = cUtilFechaHora.Fecha2Date(Fecha)
                Case 12
                    m_Fecha = cUtilFechaHora.FechaHora2DateTime(Fecha.ToString)
                Case 14
                    m_Fecha = cUtilFechaHora.FechaHoraSegundos2DateTime(Fecha.ToString)
                Case Else
                    m_Fecha = Nothing
            End Select

        End Set
    End Property

    Public Property StrFecha(Optional ByVal aformat As String = "dd/MM/yyyy", Optional ByVal aCultureinfo As System.Globalization.CultureInfo = Nothing) As String
        Get
            ' The getter ignores both parameters and returns the overridable ToString, so the text
            ' depends on the runtime type, e.g. dd/MM/yyyy for cALVAVEXFecha.
            Return Me.ToString
        End Get
        Set(ByVal strFechaNueva As String)
            ' The exact format is tried only when a culture is given. Otherwise, or if it fails,
            ' IsDate/TryParse with the current culture is used, then numeric text via LongFecha. A
            ' failed TryParseExact leaves m_Fecha at MinValue. A time alone keeps the date
            ' 01/01/0001, as cALVAVEXHora's own values do, not today's.
            If aCultureinfo Is Nothing OrElse Not DateTime.TryParseExact(strFechaNueva, aformat, aCultureinfo, Globalization.DateTimeStyles.None, m_Fecha) Then
                If IsDate(strFechaNueva) Then
                    DateTime.TryParse(strFechaNueva, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, m_Fecha)
                ElseIf IsNumeric(strFechaNueva) Then
                    ' With no culture given, text that is neither a date nor numeric leaves
                    ' m_Fecha as it was. Numeric text goes through Val, so "1430" becomes 1430,
                    ' which has four digits and is read as a time.
                    Me.LongFecha = CType(Val(strFechaNueva), Int64)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overridable so that cALVAVEXHora can also mark its value as present when it is set.
    ''' </summary>
    Public Overridable Property Fecha() As DateTime
        Get
            Return m_Fecha
        End Get
        Set(ByVal Value As DateTime)
            m_Fecha = Value
        End Set
    End Property

    Public Shared Function Now() As cALVAVEXFechaBase
        Return New cALVAVEXFechaBase(DateTime.Now)
    End Function

    ''' <summary>
    ''' True for a null reference or an empty value. IsNothing is overridable, so a cALVAVEXHora
    ''' instance applies its own rule.
    ''' </summary>
    Public Shared Function IsNothingOrNull(ByVal F As cALVAVEXFechaBase) As Boolean
        If F Is Nothing Then
            Return True
        Else
            Return F.IsNothing
        End If
    End Function

    Public Overridable ReadOnly Property IsNothing() As Boolean
        Get
            Return m_Fecha = DateTime.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Reads the field Cad from Fecha at the position where Cad appears in Formato: for
    ''' "15/01/2024", "dd/MM/yyyy" and "yyyy" it takes four characters from index 6 and returns
    ''' 2024. A field missing from Formato, or non-numeric text, gives 0.
    ''' </summary>
    Private Shared Function Formato2Fecha(ByVal Fecha As String, ByVal Formato As String, ByVal Cad As String) As Integer
        Dim Aux As String

        If Formato.IndexOf(Cad) >= 0 Then
            Aux = Fecha.Substring(Formato.IndexOf(Cad), Cad.Length)
            If IsNumeric(Aux) Then
                Formato2Fecha = Val(Aux)
            Else
                Formato2Fecha = 0
            End If
        Else
            Formato2Fecha = 0
        End If
    End Function

    Public Overloads Function ToString(ByVal format As String) As String
        ' The result is trimmed, so a format with leading or trailing spaces loses them.
        Return m_Fecha.ToString(format).Trim
    End Function

    Public Function Truncar() As Date
        Return Truncar(m_Fecha)
    End Function

    ''' <summary>
    ''' Keeps year, month and day and drops the time, e.g. 15/01/2024 14:30 becomes 15/01/2024
    ''' 00:00.
    ''' </summary>
    Public Shared Function Truncar(aDate As DateTime) As Date
        Return New Date(aDate.Year, aDate.Month, aDate.Day)
    End Function

    Protected Overridable Function pConvertToUTC() As DateTime
        ' Fecha is read through the machine's current time zone, so a value not marked as UTC is
        ' treated as local time.
        Return TimeZone.CurrentTimeZone.ToUniversalTime(Fecha)
    End Function

    Protected Overridable Function pConvertToTimeZone(TimeZone As cTimeZoneInfo) As DateTime
        Dim dateUTC As DateTime
        ' The value goes to UTC first, so the target zone's rules are applied to a UTC instant.
        ' Inside this method, TimeZone names the parameter, not System.TimeZone.
        dateUTC = pConvertToUTC()
        Return TimeZone.ConvertUTCToTimeZoneDate(dateUTC)
    End Function

    Protected Overridable Function pConvertToTimeZone(TimeZoneId As String) As DateTime
        ' Builds the zone from its id through cTimeZoneInfo.Create and reuses the overload above.
        Return pConvertToTimeZone(TimeZone:=cTimeZoneInfo.Create(TimeZoneId))
    End Function

    ''' <summary>
    ''' The base versions return a cALVAVEXFechaBase. Subclasses override them to keep their own
    ''' type and ToString format.
    ''' </summary>
    Public Overridable Function ConvertToUTC() As cALVAVEXFechaBase
        Return New cALVAVEXFechaBase(pConvertToUTC)
    End Function

    Public Overridable Function ConvertToTimeZone(ByVal TimeZone As cTimeZoneInfo) As cALVAVEXFechaBase
        Return New cALVAVEXFechaBase(pConvertToTimeZone(TimeZone))
    End Function

    Public Overridable Function ConvertToTimeZone(ByVal TimeZoneId As String) As cALVAVEXFechaBase
        Return New cALVAVEXFechaBase(pConvertToTimeZone(TimeZoneId))
    End Function
End Class
