' Collects standalone helpers: a font description parsed from a pipe-separated string, conversions
' between numbers and text written with dot thousands and comma decimals such as "1.234,56", a
' lenient Boolean conversion, Win32 calls for machine details, and a time zone converter built
' from Windows registry rules. Numero2Formato and its unpadded variant share one private routine
' that builds a Format pattern. Create loads a default zone rule under key -1 plus any per-year
' rules into a dictionary the instance keeps. Each conversion picks the rule for the date's year,
' finds that year's transitions with GetEstimateDate and applies the biases.
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
<Serializable>
Public Class cUtilFuente
    Public FontFamily As String = String.Empty
    Public Fontsize As String = String.Empty
    Public FontBold As Boolean = False
    Public FontItalic As Boolean = False
    Public FontUnderline As Boolean = False
    Public FontColor As Color?
    Public FontColorInt As Object
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Parses "family|size|bold|italic|underline"; missing fields keep their defaults and an empty
    ''' string leaves everything at its default. "Arial|10.5|1|0|1" gives family Arial, size "10.5",
    ''' bold and underline on, italic off.
    ''' </summary>
    Public Sub New(ByVal CadenaInicio As String)
        If CadenaInicio = "" Then Exit Sub
        Dim sTmp() As String = CadenaInicio.Split("|".ToCharArray)
        If sTmp.Length > 0 Then
            FontFamily = sTmp(0)
        End If
        If sTmp.Length > 1 Then
            ' Val reads only a dot as decimal point and stops at the first other character, so
            ' "10,5" becomes "10" and non-numeric text becomes "0".
            Fontsize = Val(sTmp(1)).ToString(CultureInfo.InvariantCulture)
        End If
        If sTmp.Length > 2 Then
            ' Only the exact text "1" turns a flag on; "true" or "-1" leave it off.
            FontBold = IIf(sTmp(2) = "1", True, False)
        End If
        If sTmp.Length > 3 Then
            FontItalic = IIf(sTmp(3) = "1", True, False)
        End If
        If sTmp.Length > 4 Then
            FontUnderline = IIf(sTmp(4) = "1", True, False)
        End If
    End Sub
    ''' <summary>
    ''' Takes a Win32 color number, whose low byte is red, then green, then blue; a non-numeric
    ''' value leaves FontColor unchanged.
    ''' </summary>
    Public WriteOnly Property Set_FontColor() As Object
        Set(value As Object)
            If IsNumeric(value) Then
                FontColor = Drawing.ColorTranslator.FromWin32(CInt(value))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gives the color back as a Win32 color number. An unset color and a conversion failure both
    ''' give 0, which is also the number for black, so callers cannot tell them apart.
    ''' </summary>
    Public ReadOnly Property int_FontColor() As Integer
        Get
            If FontColor Is Nothing Then
                Return 0
            Else
                Try
                    Return Drawing.ColorTranslator.ToWin32(FontColor.Value)
                Catch ex As Exception
                    Return 0
                End Try
            End If
        End Get
    End Property
End Class

<Serializable>
Public Class cUtilNumero

    ''' <summary>
    ''' Thousands and decimal separators of the text format these helpers read and write.
    ''' </summary>
    Public Const SEPARADOR_MILES As String = "."
    Public Const SEPARADOR_DECIMALES As String = ","

    ''' <summary>
    ''' Returns a Double boxed as Object, or an empty string if anything throws, as a Nothing
    ''' argument does. "1.234,5" becomes "1234,5", then "1234.5", then 1234.5.
    ''' </summary>
    Public Shared Function Format2Numero(NumeroConFormato As String, Optional ByVal esDecimal As Boolean = False) As Object
        Try
            NumeroConFormato = NumeroConFormato.Replace(".", String.Empty)
            NumeroConFormato = NumeroConFormato.Replace(",", ".")
            ' A lone minus sign becomes empty so Val yields 0 for it.
            If NumeroConFormato = "-" Then
                NumeroConFormato = String.Empty
            End If
            ' Val ignores the current culture and stops at the first character it cannot read, so
            ' "12abc" gives 12 and "" gives 0.
            Format2Numero = Val(NumeroConFormato)
            Return Format2Numero
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the magnitude of a numeric value as Long, so -5 gives 5; non-numeric input or any
    ''' exception gives DefValue. The Double from Val is rounded by the conversion to Long.
    ''' </summary>
    Public Shared Function Loquesea2Long(Obj As Object, Optional DefValue As Long = 0) As Long
        Try
            If IsNumeric(Obj) Then
                Loquesea2Long = Math.Abs(Val(Obj))
            Else
                Loquesea2Long = DefValue
            End If
        Catch ex As Exception
            Loquesea2Long = DefValue
        End Try
    End Function

    Public Shared Function miIsNumeric(obj As Object) As Boolean
        Return IsNumeric(obj)
    End Function

    Public Shared Function int2string(int As Integer) As String
        Return int.ToString
    End Function

    Public Shared Function Format2NumeroSQL(NumeroConFormato As String) As String
        ' Written as SQL reads a number, with a dot for decimals, whatever the current culture.
        Return Convert.ToString(Format2Numero(NumeroConFormato), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats with up to NumDecimales decimals, padding whole numbers with zeros; zero comes back
    ''' empty unless PonerCero is True.
    ''' </summary>
    Public Shared Function Numero2Formato(Numero As Object, Optional PonerCero As Boolean = False, Optional NumDecimales As Integer = 2) As Object
        Return pNumero2Formato(Numero, PonerCero, NumDecimales, True)
    End Function

    ''' <summary>
    ''' Same as Numero2Formato except that a value with no decimal comma gets no decimals at all.
    ''' </summary>
    Public Shared Function Numero2FormatoSinRellenarDecimales(Numero As Object, Optional PonerCero As Boolean = False, Optional NumDecimales As Integer = 2) As Object
        Return pNumero2Formato(Numero, PonerCero, NumDecimales, False)
    End Function

    ''' <summary>
    ''' The pattern keeps as many decimals as the value's text already has, capped at NumDecimales;
    ''' RellenarDecimales only matters when the text has no comma. With NumDecimales 2, "3,14159"
    ''' gets "#,###,##0.00", "3,5" gets "#,###,##0.0", and "7" gets ".00" only when padding is asked
    ''' for.
    ''' </summary>
    Private Shared Function pNumero2Formato(Numero As Object, PonerCero As Boolean, NumDecimales As Integer, ByVal RellenarDecimales As Boolean) As Object
        ' Any error jumps to the label below, so the result is whatever r held at that point,
        ' Nothing if Format itself failed.
        On Error GoTo ErrorHandler

        'formatear cadena
        Dim sForm As String
        Dim r As Object
        Dim i As Integer
        Dim length As Integer

        sForm = "#,###,##0"

        If NumDecimales > 0 Then
            If Not (Numero Is Nothing) And Not (Numero Is DBNull.Value) Then
                ' The comma is sought in the value's text form, which for a number follows the
                ' current culture, so it is only found where the culture writes decimals with a
                ' comma.
                i = InStr(1, Numero, ",")
                If i <> 0 Then
                    ' Count of characters after the comma, e.g. 5 for "3,14159".
                    length = Len(CStr(Numero)) - i
                    ' Longitud de los decimales
                    If length > NumDecimales Then
                        sForm = sForm & "." & cUtilCadena.FillString(NumDecimales, "0"c)
                    Else
                        sForm = sForm & "." & cUtilCadena.FillString(length, "0"c)
                    End If
                Else
                    If RellenarDecimales Then
                        sForm = sForm & "." & cUtilCadena.FillString(NumDecimales, "0"c)
                    End If
                End If
            End If
        End If

        ' Format applies the current culture's separators to the pattern's "," and ".".
        r = Format(Numero, sForm)

        ' A trailing comma left by the format is dropped, so "12," becomes "12".
        If Right(r, 1) = "," Then
            r = Mid(r, 1, Len(r) - 1)
        End If

        'y ahora quitarle los ceros si hay
        If Not PonerCero Then
            ' Turns the formatted text back into dot-decimal form so Val can test it for zero;
            ' "0,00" becomes "0.00", which is 0, so the result is emptied.
            sForm = r
            sForm = sForm.Replace(".", String.Empty)
            sForm = cUtilCadena.Reemplazar(sForm, ",", ".", True)
            If Val(sForm) = 0 Then
                r = String.Empty
            End If
        End If

' Reached both on success and after an error.
ErrorHandler:
        pNumero2Formato = r
    End Function

    ''' <summary>
    ''' Pads to NumDecimales decimals when that is positive; zero gives an empty string unless
    ''' PonerCero, and an exception gives Numero's own text.
    ''' </summary>
    Public Shared Function Numero2FormatoBonito(Numero As Object, Optional PonerCero As Boolean = False, Optional NumDecimales As Integer = 2) As String
        Try
            'formatear cadena
            Dim sForm As String = "#,###,##0"

            If NumDecimales > 0 Then
                If Not (Numero Is Nothing) Or Not (Numero Is DBNull.Value) Then
                    sForm = sForm & "." & cUtilCadena.FillString(NumDecimales, "0"c)
                End If
            End If

            Numero2FormatoBonito = Format(Numero, sForm)

            If Right(Numero2FormatoBonito, 1) = "," Then
                Numero2FormatoBonito = Mid(Numero2FormatoBonito, 1, Len(Numero2FormatoBonito) - 1)
            End If

            'y ahora quitarle los ceros si hay
            If Not PonerCero Then
                sForm = Numero2FormatoBonito
                ' Dots removed and comma turned into a dot so Val can tell whether the shown value
                ' is zero.
                sForm = cUtilCadena.Reemplazar(sForm, ".", String.Empty, True)
                sForm = cUtilCadena.Reemplazar(sForm, ",", ".", True)
                If Val(sForm) = 0 Then
                    Numero2FormatoBonito = String.Empty
                End If
            End If

            Return Numero2FormatoBonito
        Catch ex As Exception
            Return (Numero.ToString)
        End Try
    End Function

    ''' <summary>
    ''' IsNumeric follows the current culture while Val does not, so under a culture with a decimal
    ''' comma "1,5" passes the test and Val reads only the 1.
    ''' </summary>
    Public Shared Function Str2Long(str As String, Optional ValorOpcional As Long = 0) As Long
        If IsNumeric(str) Then
            ' Truncate drops the fraction toward zero: "7.9" gives 7 and "-7.9" gives -7.
            Return Math.Truncate(Val(str))
        Else
            Return ValorOpcional
        End If
    End Function

    ''' <summary>
    ''' Same test as Str2Long but keeps the fraction; non-numeric text gives ValorOpcional.
    ''' </summary>
    Public Shared Function Str2Double(str As String, Optional ValorOpcional As Double = 0) As Double
        If IsNumeric(str) Then
            Return Val(str)
        Else
            Return ValorOpcional
        End If
    End Function

    ''' <summary>
    ''' Long entry point for BytesPlus2Formato; any error gives an empty string.
    ''' </summary>
    Public Shared Function Bytes2Formato(Bytes As Long) As String
        Try
            Return BytesPlus2Formato(Val(Bytes))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Picks the unit from whole kilobytes of 1024 bytes: 0 shows bytes, 1 to 1024 shows whole Kb,
    ''' larger shows Mb or Gb with one decimal. 5000 bytes is 4 Kb; 2,000,000 bytes is 1953 Kb, and
    ''' 1953/1024 gives 1.9 Mb; 3 × 1024³ bytes is 3,145,728 Kb, over 1024 is 3072, above 1024, so
    ''' 3.0 Gb.
    ''' </summary>
    Public Shared Function BytesPlus2Formato(Bytes As Decimal) As String
        ' Int floors, so 1023 bytes is still 0 Kb and shows as "1023 bytes".
        Dim kbytes As Decimal = Int(CDbl(Bytes) / 1024)
        Select Case kbytes
            Case 0
                BytesPlus2Formato = Bytes & " bytes"
            Case 1 To 1024
                BytesPlus2Formato = kbytes & " Kb"
            Case Else
                If kbytes / 1024 > 1024 Then
                    BytesPlus2Formato = Format(kbytes / 1024 / 1024, "#,###.0") & " Gb"
                Else
                    BytesPlus2Formato = Format(kbytes / 1024, "#,###.0") & " Mb"
                End If
        End Select
    End Function

End Class

''' <summary>
''' Lenient conversion of database and user values to Boolean.
''' </summary>
Public Class cUtilObject
    ''' <summary>
    ''' Nothing and DBNull give False, and numbers give True when non-zero. Among non-numeric
    ''' strings only "0", "false" and "no" are False, so any other text, including "", is True.
    ''' Other types go through CBool, which may throw.
    ''' </summary>
    Public Shared Function Obj2Boolean(ObjValor As Object) As Boolean
        If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
            Return False
        ElseIf IsNumeric(ObjValor) Then
            ' Numeric text is caught here too, so "2" gives True and "0" gives False before the
            ' string test below.
            Return IIf(Val(ObjValor) = 0, False, True)
        ElseIf TypeOf ObjValor Is String Then
            ' Compared trimmed and lower-cased, so " NO " counts as "no".
            Dim cad As String = ObjValor.ToString.Trim.ToLower
            If cad = "0" Or cad = "false" Or cad = "no" Then Return False Else Return True
        ElseIf CBool(ObjValor) Then
            Return CBool(ObjValor)
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Reads machine information through ANSI Win32 calls that write into fixed-size string buffers.
''' </summary>
<Serializable>
Public Class cUtilSistemInfo
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, _
       ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, _
       ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer

    Private Declare Function WNetGetUser Lib "mpr.dll" Alias "WNetGetUserA" (ByVal lpName As String, ByVal lpUserName As String, ByRef lpnLength As Integer) As Integer

    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Long, ByVal lpBuffer As String) As Long
    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Long, ByVal lpTempFileName As String) As Long

    ''' <summary>
    ''' Returns the volume serial of the drive holding the application, as a decimal string.
    ''' </summary>
    Public Function NumSerie() As String
        Dim SerialNum As Long
        Dim RootPath As String
        Dim VolName As String
        Dim VolNameLen As Long
        Dim SerialNumLen As Long
        Dim MaxCompLen As Long
        Dim SysFlags As Long
        Dim FileSysName As String
        Dim FileSysNameLen As Long
        Dim Retval As Long
        Try
            ' First three characters of the base folder, e.g. "C:\" for a program under C:.
            RootPath = Left(AppDomain.CurrentDomain.BaseDirectory, 3)
            VolName = Space(256)
            VolNameLen = Len(VolName)
            FileSysName = Space(256)
            FileSysNameLen = Len(FileSysName)
            SerialNumLen = Len(SerialNum)
            ' The serial comes back through the ByRef argument as a signed 32-bit number, so
            ' serials with the top bit set print as negative; if the call writes nothing the
            ' variable keeps 0 and "0" is returned.
            Retval = GetVolumeInformation(RootPath, VolName, VolNameLen, SerialNum, MaxCompLen, SysFlags, FileSysName, FileSysNameLen)
            NumSerie = CStr(SerialNum)
            Return NumSerie
        Catch ex As Exception
            Return ("")
        End Try
    End Function
    ''' <summary>
    ''' Returns the user name reported by WNetGetUser, or "[Desconocido]" when Defecto is True and
    ''' the buffer was not filled; errors give "".
    ''' </summary>
    Public Function Usuario(ByVal Defecto As Boolean) As String
        Dim User As String
        Dim Name As String
        Try
            User = Space(255)
            Name = ""
            WNetGetUser(Name, User, 255)
            ' A buffer without a null character was never written by the call, which is treated as
            ' failure.
            If InStr(1, User, vbNullChar) = 0 Then
                If Defecto Then
                    User = "[Desconocido]"
                Else
                    User = ""
                End If
            Else
                ' Keeps the text before the first null, trimmed of the padding.
                User = Trim(Mid(User, 1, InStr(1, User, vbNullChar) - 1))
            End If
            Usuario = User
            Return Usuario
        Catch ex As Exception
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Same buffer scheme as Usuario for the computer name, with "[Desconocida]" as the fallback
    ''' and no trimming.
    ''' </summary>
    Public Function Maquina(ByVal Defecto As Boolean) As String
        Dim retval As Long
        Dim Computer As String
        Try
            Computer = Space(255)
            retval = GetComputerName(Computer, 255)
            If InStr(1, Computer, vbNullChar) = 0 Then
                If Defecto Then
                    Computer = "[Desconocida]"
                Else
                    Computer = ""
                End If
            Else
                Computer = Mid(Computer, 1, InStr(1, Computer, vbNullChar) - 1)
            End If
            Maquina = Computer
            Return Maquina
        Catch ex As Exception
            Return ("")
        End Try
    End Function

    Public Function DirectorioWindowsTemp() As String
        Dim Buffer As String
        Dim ReturnValue As Long
        Try

            Buffer = Space(255)
            ReturnValue = GetTempPath(Len(Buffer), Buffer)
            ' With no null in the buffer, InStr gives 0 and Left gets -1, which throws, so the
            ' catch returns "".
            DirectorioWindowsTemp = Left(Buffer, InStr(1, Buffer, vbNullChar) - 1)

            Return DirectorioWindowsTemp
        Catch ex As Exception
            Return ("")
        End Try
    End Function

End Class

''' <summary>
''' Converts between a Windows time zone, described by its registry rules, and UTC.
''' </summary>
<Serializable>
Public Class cTimeZoneInfo

    ''' <summary>
    ''' Trimmed, lower-cased form of the id given at construction.
    ''' </summary>
    Protected _Id As String = String.Empty
    Public Descripcion As String = String.Empty

    '-- Variables y estructuras para leer el registro
    Private _tzis As Dictionary(Of Integer, RegistryTimeZoneInformation)

    ''' <summary>
    ''' Keeps the rule dictionary: key -1 holds the default rule, other keys are years with their
    ''' own rule.
    ''' </summary>
    Public Sub New(ByVal tzis As Dictionary(Of Integer, RegistryTimeZoneInformation), ByVal aId As String)
        _tzis = tzis
        If Not String.IsNullOrEmpty(aId) Then
            _Id = aId.Trim.ToLower
        End If
    End Sub

    Public ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property

    ''' <summary>
    ''' Reads the registry key name of the system's current zone; Nothing when the key or value is
    ''' absent.
    ''' </summary>
    Public Shared Function LocalTimeZoneId() As String
        Dim AccesoRegistro As RegistryKey
        AccesoRegistro = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\TimeZoneInformation", RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.ExecuteKey)
        If AccesoRegistro Is Nothing Then Return Nothing
        Using AccesoRegistro
            Return CType(AccesoRegistro.GetValue("TimeZoneKeyName", Nothing, RegistryValueOptions.None), String)
        End Using
    End Function

    ''' <summary>
    ''' Builds a converter for the system zone; Nothing when that zone cannot be opened in the
    ''' registry.
    ''' </summary>
    Public Shared Function LocalTimeZoneInfo() As cTimeZoneInfo
        Return cTimeZoneInfo.Create(LocalTimeZoneId)
    End Function

    ''' <summary>
    ''' Opens the zone's key under the Time Zones path with the id as given, not lower-cased;
    ''' Nothing when that key does not exist. A missing TZI or per-year value makes the structure
    ''' constructor throw.
    ''' </summary>
    Public Shared Function Create(id As String) As cTimeZoneInfo
        Dim tzis As New Dictionary(Of Integer, RegistryTimeZoneInformation)

        If id Is Nothing Then id = String.Empty

        Dim AccesoRegistro As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Time Zones", id), RegistryKeyPermissionCheck.Default, System.Security.AccessControl.RegistryRights.ExecuteKey)
        If AccesoRegistro Is Nothing Then
            Return Nothing
        End If
        ' TZI is the default rule, used for any year without its own entry.
        tzis.Add(-1, New RegistryTimeZoneInformation(CType(AccesoRegistro.GetValue("TZI", Nothing, RegistryValueOptions.None), Byte())))

        Dim subkey As RegistryKey = AccesoRegistro.OpenSubKey("Dynamic DST")
        If subkey IsNot Nothing Then
            Dim FirstEntry As Integer = Convert.ToInt32(subkey.GetValue("FirstEntry"))
            Dim LastEntry As Integer = Convert.ToInt32(subkey.GetValue("LastEntry"))
            Dim year As Integer
            ' One value per year from FirstEntry to LastEntry inclusive, each named by the year
            ' number.
            For year = FirstEntry To LastEntry
                tzis.Add(year, New RegistryTimeZoneInformation(CType(subkey.GetValue(year.ToString, Nothing, RegistryValueOptions.None), Byte())))
            Next
            subkey.Close()
        End If
        AccesoRegistro.Close()
        Return New cTimeZoneInfo(tzis, id)
    End Function

    ''' <summary>
    ''' Turns a transition rule into a date in the given year. Day is the week of the month, 1 to 5,
    ''' and DayOfWeek 0 is Sunday; the rule's own Year field is not used. Month 0 means no
    ''' transition and gives DateTime.MinValue.
    ''' </summary>
    Public Function GetEstimateDate(year As Integer, _date As SystemTime) As DateTime
        If _date.Month = 0 Then
            Return DateTime.MinValue
        End If

        Dim dt As New DateTime(year, _date.Month, 1, _date.Hour, _date.Minute, _date.Second, _date.Milliseconds)
        Dim dow As DayOfWeek = CType(_date.DayOfWeek, DayOfWeek)

        ' Moves from the 1st to the first matching weekday. If the 1st is a Wednesday (3) and the
        ' rule wants Sunday (0), 3 > 0, so 0 + 7 - 3 = 4 days are added, giving the 5th; week 2
        ' then adds 7 more, giving the 12th.
        dt = dt.AddDays(CDbl(IIf((CInt(dt.DayOfWeek) <= CInt(dow)), (CInt(dow) - CInt(dt.DayOfWeek)), (CInt(dow) + 7 - CInt(dt.DayOfWeek)))))

        Dim i As Integer
        ' Week 5 from the 5th gives the 33rd, which spills into the next month and is pulled back
        ' by the line below.
        For i = 1 To _date.Day - 1
            dt = dt.AddDays(7)
        Next
        ' Week 5 means the last one, which may be the fourth.
        If dt.Month <> _date.Month Then dt = dt.AddDays(-7)

        Return dt
    End Function

    ''' <summary>
    ''' Local time in this zone to UTC: UTC equals local time plus Bias plus either DaylightBias or
    ''' StandardBias, all in minutes.
    ''' </summary>
    Public Function ConvertTimeZoneDateToUTC(aTimeZoneDate As DateTime) As DateTime
        Dim tzi As RegistryTimeZoneInformation
        ' A per-year rule wins; otherwise the default rule from key -1 is used.
        If Not _tzis.TryGetValue(aTimeZoneDate.Year, tzi) Then
            tzi = _tzis(-1)
        End If

        ' With Bias -60 and DaylightBias -60, a local 12:00 in the daylight period becomes 11:00
        ' here and 10:00 after the second adjustment.
        Dim _date As DateTime = aTimeZoneDate.AddMinutes(tzi.Bias)
        Dim DaylightDate As DateTime = GetEstimateDate(aTimeZoneDate.Year, tzi.DaylightDate)
        Dim StandardDate As DateTime = GetEstimateDate(aTimeZoneDate.Year, tzi.StandardDate)
        Dim IsDaylight As Boolean

        ' When daylight time starts later in the year than standard time, the daylight period
        ' wraps across the new year, so it is the span outside the two dates. Both comparisons are
        ' strict, so the exact transition instants count as standard time. The transition dates
        ' are local wall-clock times, so the local time given is compared with them.
        If DaylightDate < StandardDate Then
            IsDaylight = DaylightDate < aTimeZoneDate And aTimeZoneDate < StandardDate
        ElseIf DaylightDate > StandardDate Then
            IsDaylight = DaylightDate < aTimeZoneDate Or aTimeZoneDate < StandardDate
        End If

        ' When both transition dates are equal, including both MinValue for zones without daylight
        ' time, neither branch ran and IsDaylight stays False, so StandardBias applies.
        _date = _date.AddMinutes(IIf(IsDaylight, tzi.DaylightBias, tzi.StandardBias))

        Return _date

    End Function

    ''' <summary>
    ''' UTC to local time in this zone, the inverse of ConvertTimeZoneDateToUTC.
    ''' </summary>
    Public Function ConvertUTCToTimeZoneDate(utc As DateTime) As DateTime
        Dim tzi As RegistryTimeZoneInformation
        If Not _tzis.TryGetValue(utc.Year, tzi) Then
            tzi = _tzis(-1)
        End If

        ' Local time before either daylight or standard bias; with Bias -60, UTC 10:00 gives
        ' 11:00.
        Dim _date As DateTime = utc.AddMinutes(-tzi.Bias)
        Dim DaylightDate As DateTime = GetEstimateDate(utc.Year, tzi.DaylightDate)
        Dim StandardDate As DateTime = GetEstimateDate(utc.Year, tzi.StandardDate)
        Dim IsDaylight As Boolean
        ' StandardDate is written in daylight time, so it is compared with _date in daylight time.
        Dim _dateDaylight As DateTime = _date.AddMinutes(-tzi.DaylightBias)

        ' DaylightDate is compared with _date, the standard-time reading, because the clock shows
        ' standard time when daylight time starts.
        If DaylightDate < StandardDate Then
            IsDaylight = DaylightDate < _date And _dateDaylight < StandardDate
        ElseIf DaylightDate > StandardDate Then
            IsDaylight = DaylightDate < _date Or _dateDaylight < StandardDate
        End If
        ' Subtracting a DaylightBias of -60 turns 11:00 into 12:00 in the daylight period.
        _date = _date.AddMinutes(-CInt(IIf(IsDaylight, tzi.DaylightBias, tzi.StandardBias)))
        Return _date
    End Function

    ''' <summary>
    ''' A Nothing date gives Nothing and an empty date gives an empty cALVAVEXFechaHora. Otherwise the
    ''' value goes from the user's zone to UTC and then to the local zone. The local zone is read
    ''' from the registry again on every call.
    ''' </summary>
    Public Shared Function TimeZoneUsuario_A_TimezoneSistema(aFechaTimeZoneUsuario As cALVAVEXFechaBase, UserTimeZone As cTimeZoneInfo) As cALVAVEXFechaHora
        If aFechaTimeZoneUsuario Is Nothing Then
            Return Nothing
        ElseIf aFechaTimeZoneUsuario.IsNothing Then
            Return New cALVAVEXFechaHora
        Else
            Dim data As DateTime = aFechaTimeZoneUsuario.Fecha
            Dim data2 As DateTime = UserTimeZone.ConvertTimeZoneDateToUTC(data)
            Dim data3 As DateTime = LocalTimeZoneInfo.ConvertUTCToTimeZoneDate(data2)
            Return New cALVAVEXFechaHora(data3)
        End If
    End Function

    ''' <summary>
    ''' Reverse direction: system zone to UTC to the user's zone, with the same handling of Nothing
    ''' and empty dates, and the system zone read again on each call.
    ''' </summary>
    Public Shared Function TimezoneSistema_A_TimeZoneUsuario(aFechaHoraTimezoneSistema As cALVAVEXFechaBase, UserTimeZone As cTimeZoneInfo) As cALVAVEXFechaHora
        If aFechaHoraTimezoneSistema Is Nothing Then
            Return Nothing
        ElseIf aFechaHoraTimezoneSistema.IsNothing Then
            Return New cALVAVEXFechaHora
        Else
            Dim data As DateTime = aFechaHoraTimezoneSistema.Fecha
            Dim data2 As DateTime = LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(data)
            Dim data3 As DateTime = UserTimeZone.ConvertUTCToTimeZoneDate(data2)
            Return New cALVAVEXFechaHora(data3)
        End If
    End Function


#Region "REGISTRY"
    ''' <summary>
    ''' Eight 16-bit fields in the order of the Win32 SYSTEMTIME structure; in a transition rule Day
    ''' is the week of the month.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    <Serializable> _
    Public Structure SystemTime
        Public Year As Short
        Public Month As Short
        Public DayOfWeek As Short
        Public Day As Short
        Public Hour As Short
        Public Minute As Short
        Public Second As Short
        Public Milliseconds As Short
    End Structure
    ''' <summary>
    ''' One zone rule as stored in the registry: Bias, StandardBias and DaylightBias in minutes,
    ''' then the dates that start standard and daylight time.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    <Serializable> _
    Public Structure RegistryTimeZoneInformation
        Public Bias As Integer
        Public StandardBias As Integer
        Public DaylightBias As Integer
        Public StandardDate As SystemTime
        Public DaylightDate As SystemTime

        ''' <summary>
        ''' Reads fields at fixed offsets with BitConverter, which uses the machine's byte order:
        ''' three 32-bit values at 0, 4 and 8, then eight 16-bit standard-date fields from 12 and
        ''' eight daylight-date fields from 28, 44 bytes in all. A shorter array throws.
        ''' </summary>
        Public Sub New(ByVal bytes As Byte())
            Me.Bias = BitConverter.ToInt32(bytes, 0)
            Me.StandardBias = BitConverter.ToInt32(bytes, 4)
            Me.DaylightBias = BitConverter.ToInt32(bytes, 8)
            Me.StandardDate.Year = BitConverter.ToInt16(bytes, 12)
            Me.StandardDate.Month = BitConverter.ToInt16(bytes, 14)
            Me.StandardDate.DayOfWeek = BitConverter.ToInt16(bytes, 16)
            Me.StandardDate.Day = BitConverter.ToInt16(bytes, 18)
            Me.StandardDate.Hour = BitConverter.ToInt16(bytes, 20)
            Me.StandardDate.Minute = BitConverter.ToInt16(bytes, 22)
            Me.StandardDate.Second = BitConverter.ToInt16(bytes, 24)
            Me.StandardDate.Milliseconds = BitConverter.ToInt16(bytes, 26)
            Me.DaylightDate.Year = BitConverter.ToInt16(bytes, 28)
            Me.DaylightDate.Month = BitConverter.ToInt16(bytes, 30)
            Me.DaylightDate.DayOfWeek = BitConverter.ToInt16(bytes, 32)
            Me.DaylightDate.Day = BitConverter.ToInt16(bytes, 34)
            Me.DaylightDate.Hour = BitConverter.ToInt16(bytes, 36)
            Me.DaylightDate.Minute = BitConverter.ToInt16(bytes, 38)
            Me.DaylightDate.Second = BitConverter.ToInt16(bytes, 40)
            Me.DaylightDate.Milliseconds = BitConverter.ToInt16(bytes, 42)

        End Sub
    End Structure
#End Region


End Class
