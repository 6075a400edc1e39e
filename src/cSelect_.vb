' Wraps a DataTable loaded from a cbasedatos query and walks it with a one-based row cursor,
' giving typed reads and writes of the current row's columns. Open_ runs the query through
' BD.AbrirSelect with the collected parameters and resets the cursor to the first row. MoveFirst,
' MoveNext, EOF or AbsolutePage then position it, and every Campo accessor reads row m_indice - 1.
' Errors go through TrataExcepcion, which records them for HayError and UltimoError and rethrows
' only while LanzarExcepciones is True; otherwise accessors return fallback values. Paging is
' virtual: PageSize only maps page numbers to cursor positions over the rows already loaded.
Imports System.Data.Common
Imports System.Collections.Generic
Imports _UtilCr


''' <summary>Clase que maneja las consultas en Tablas(dataTable)</summary>
<Serializable()> Public Class cSelect_
	Protected m_DataTable As DataTable = Nothing
	Protected m_Exception As Exception = Nothing
	Protected m_LazarExcepciones As Boolean = True
	''' <summary>
	''' One-based cursor into m_DataTable.Rows: 0 means there is no table, and Rows.Count + 1 means
	''' past the end, which EOF reports.
	''' </summary>
	Protected m_indice As Integer = 0
	''' <summary>
	''' Rows per virtual page; 0 turns paging off (see PageCount and AbsolutePage).
	''' </summary>
	Protected m_PageSize As Integer = 0
	Protected m_Query As String = String.Empty
	Protected m_DbItem As CDebugItem = Nothing
	''' <summary>
	''' Named parameters that Open_ passes to BD.AbrirSelect. Because the field is NonSerialized, it
	''' is Nothing after binary deserialization; GetParamValue returns an empty string in that case.
	''' </summary>
	<NonSerialized()> Protected m_parameters As IDictionary = New Dictionary(Of String, Object)()
	''' <summary>
	''' Open_ passes this to BD.AbrirSelect on every call, so set it before opening.
	''' </summary>
	Public ForzarRollback As Boolean = False

	Public Sub New(ByRef BD As cbasedatos, ByVal SQL As String, ByVal TimeOut As Integer, ByVal DbgTipo As CDebugItem.eTipoCodigo, ByVal DbgInfo As String)
		Me.Open_(BD, SQL, TimeOut, DbgTipo, DbgInfo)
	End Sub
	Public Sub New(ByRef BD As cbasedatos, ByVal SQL As String, ByVal TimeOut As Integer)
		Me.Open_(BD, SQL, TimeOut)
	End Sub
	Public Sub New(ByRef BD As cbasedatos, ByVal SQL As String)
		Me.Open_(BD, SQL)
	End Sub
	#Region "  Ejecutar y Liberar  "
	Public Sub New()
	End Sub
	''' <summary>
	''' Wraps a table that is already built, without running a query; the cursor starts on the first
	''' row, or at 0 if Dt is Nothing.
	''' </summary>
	Public Sub New(ByVal Dt As DataTable)
		m_DataTable = Dt
		Me.MoveFirst()
	End Sub
	''' <summary>
	''' Disposes the table but keeps the reference, whereas Close also clears the reference so that
	''' EOF becomes True.
	''' </summary>
	Public Overridable Sub Finalice()
		If m_DataTable IsNot Nothing Then
			m_DataTable.Dispose()
		End If
	End Sub
	Public Property Query() As String
		Get
			Return Me.m_Query
		End Get
		Set(value As String)
			Me.m_Query = value
		End Set
	End Property
	Public ReadOnly Property Paramters() As IDictionary
		Get
			Return m_parameters
		End Get
	End Property
	''' <summary>
	''' Sets or replaces the value stored under ParamName, so adding the same name twice keeps only
	''' the last value; the change applies on the next Open_.
	''' </summary>
	Public Sub AddParam(ByVal ParamName As String, ByVal Obj As Object)
		m_parameters(ParamName) = Obj
	End Sub
	Public Sub RemoveParam(ByVal ParamName As String, ByVal Obj As Object)
		m_parameters.Remove(ParamName)
	End Sub

	''' valor de un parámetro del select con el nombre
	Public ReadOnly Property GetParamValue(ByVal Nombre As String) As Object
		Get
			' A missing name and a Nothing dictionary both return an empty string instead of
			' Nothing.
			If m_parameters Is Nothing Then
				Return String.Empty
			ElseIf (m_parameters.Contains(Nombre)) Then
				' AddParam and cQueryGen store plain values, given as they are; a DbParameter gives
				' its Value.
				If TypeOf m_parameters(Nombre) Is DbParameter Then Return CType(m_parameters(Nombre), DbParameter).Value
				Return m_parameters(Nombre)
			Else
				Return String.Empty
			End If
		End Get
	End Property
	#End Region
Public ReadOnly Property UltimoError() As String
	Get
		If m_Exception Is Nothing Then Return String.Empty Else Return m_Exception.Message
	End Get
End Property
Public ReadOnly Property HayError() As Boolean
	Get
		Return Not (m_Exception Is Nothing)
	End Get
End Property
Public Property LanzarExcepciones() As Boolean
	Get
		Return m_LazarExcepciones
	End Get
	Set(value As Boolean)
		m_LazarExcepciones = value
	End Set
End Property
Public Overridable Property PageSize() As Integer
	Get
		Return m_PageSize
	End Get
	Set(value As Integer)
		m_PageSize = value
		' A negative size is stored as 0, which turns paging off.
		If value < 0 Then
			m_PageSize = 0
		End If
	End Set
End Property
''' <summary>
''' Clears any earlier error and stores SQL so the overload without SQL can run it again. It then
''' loads the table with the current parameters and ForzarRollback. Returns False when BD reports an
''' error, which is handled like an exception, or when no table comes back; a Nothing table records
''' no error, so HayError stays False.
''' </summary>
Public Overridable Function Open_(ByRef BD As cbasedatos, ByVal SQL As String, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir, Optional ByVal Info As String = "") As Boolean
	Try
		m_Exception = Nothing
		Me.m_Query = SQL
		m_DataTable = BD.AbrirSelect(SQL, TimeOut, Me.ForzarRollback, DbgTipo, Info, m_parameters)
		If BD.HayError Then Me.TrataExcepcion(BD.exception) : Return False
		If m_DataTable Is Nothing Then Return False
		' Puts the cursor on the first row; for an empty table EOF is still True.
		m_indice = 1
		Return True
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return False
	End Try
End Function
''' <summary>
''' Runs again the last query set through Open_ or Query, using the current parameters.
''' </summary>
Public Overridable Function Open_(ByRef BD As cbasedatos, Optional ByVal TimeOut As Integer = -1, Optional ByVal DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo._Sin_Definir, Optional ByVal Info As String = "") As Boolean
	Return Me.Open_(BD, m_Query, TimeOut, DbgTipo, Info)
End Function
Public Overridable Sub Close()
	Try
		If m_DataTable Is Nothing Then Exit Sub
		m_DataTable.Dispose()
		' Clearing the reference makes EOF True and makes MoveFirst set the cursor to 0.
		m_DataTable = Nothing
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
''' <summary>
''' Single error path: the exception is kept for HayError and UltimoError. When LanzarExcepciones is
''' False, the caller returns its fallback instead: False, Nothing, or True for EOF.
''' </summary>
Protected Sub TrataExcepcion(ByVal Ex As Exception)
	m_Exception = Ex
	If m_LazarExcepciones Then Throw m_Exception
End Sub
#Region "   DataColumn  "
Public Function ExisteCampo(ByVal StrIndice As String) As Boolean
	Try
		Return m_DataTable.Columns.Contains(StrIndice)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return False
	End Try
End Function
Public Function ExisteCampo(ByVal IntIndice As Int32) As Boolean
	Try
		' Valid positions run from 0 to Columns.Count - 1; with 3 columns, 3 gives False.
		Return (m_DataTable.Columns.Count > IntIndice) And (IntIndice >= 0)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return False
	End Try
End Function
Public Function CampoSiExiste(ByVal StrIndice As String, Optional ByVal ValorAlternativo As Object = Nothing) As Object
	Try
		If Me.ExisteCampo(StrIndice) Then Return m_DataTable.Rows(m_indice - 1)(StrIndice)
		' A missing column gives ValorAlternativo, or DBNull.Value when none is passed, so callers
		' can test it like a null field.
		Return IIf(ValorAlternativo Is Nothing, DBNull.Value, ValorAlternativo)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoSiExiste(ByVal IntIndice As Int32, Optional ByVal ValorAlternativo As Object = Nothing) As Object
	Try
		If Me.ExisteCampo(IntIndice) Then Return m_DataTable.Rows(m_indice - 1)(IntIndice)
		Return IIf(ValorAlternativo Is Nothing, DBNull.Value, ValorAlternativo)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoIsNull(ByVal StrIndice As String) As Object
	' If Campo fails while exceptions are off, it returns Nothing, so this gives False rather than
	' True.
	Return Me.Campo(StrIndice) Is DBNull.Value
End Function
Public Function CampoIsNull(ByVal Indice As Int32) As Object
	Return Me.Campo(Indice) Is DBNull.Value
End Function
Public Function Campo(ByVal StrIndice As String) As Object
	Try
		Return m_DataTable.Rows(m_indice - 1)(StrIndice)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function Campo(ByVal IntIndice As Int32) As Object
	Try
		Return m_DataTable.Rows(m_indice - 1)(IntIndice)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoBool(ByVal StrIndice As String) As Boolean
	Try
		Return pCampoBool(m_DataTable.Rows(m_indice - 1)(StrIndice), False)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoBool(ByVal IntIndice As Int32) As Object
	Try
		Return pCampoBool(m_DataTable.Rows(m_indice - 1)(IntIndice), False)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoBoolSiExiste(ByVal IntIndice As Int32, Optional ByVal ValorSiNoExiste As Boolean = False) As Object
	Try
		If Me.ExisteCampo(IntIndice) Then Return pCampoBool(m_DataTable.Rows(m_indice - 1)(IntIndice), False)
		Return ValorSiNoExiste
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoBoolSiExiste(ByVal StrIndice As String, Optional ByVal ValorSiNoExiste As Boolean = False, Optional ByVal ValorSiEsDBNull As Boolean = False) As Object
	Try
		If Me.ExisteCampo(StrIndice) Then Return pCampoBool(m_DataTable.Rows(m_indice - 1)(StrIndice), ValorSiEsDBNull)
		Return ValorSiNoExiste
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Private Function pCampoBool(ByVal Obj As Object, Optional ByVal ValorSiEsDBNull As Boolean = False) As Boolean
	' DBNull maps to the caller's default; CampoBool and the Int32 CampoBoolSiExiste pass False.
	If Obj Is DBNull.Value Then Return ValorSiEsDBNull
	If TypeOf Obj Is Boolean Then Return CType(Obj, Boolean)
	' Values that are not Boolean are read as text: empty, blank or "0" after trimming give False,
	' and anything else gives True. For example, "1" and "S" give True and " 0 " gives False.
	If Obj.ToString().Trim() = "" Or Obj.ToString().Trim() = "0" Then Return False
	Return True
End Function
Public Function CampoNum(ByVal StrIndice As String, Optional ByVal SiDBNull As Object = Nothing) As Object
	Try
		Return pCampoNum(m_DataTable.Rows(m_indice - 1)(StrIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoNum(ByVal IntIndice As Int32, Optional ByVal SiDBNull As Object = Nothing) As Object
	Try
		Return pCampoNum(m_DataTable.Rows(m_indice - 1)(IntIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoNumSiExiste(ByVal IntIndice As Int32, Optional ByVal SiDBNullONoExiste As Object = Nothing) As Object
	Try
		If Me.ExisteCampo(IntIndice) Then Return pCampoNum(m_DataTable.Rows(m_indice - 1)(IntIndice), SiDBNullONoExiste)
		Return SiDBNullONoExiste
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoNumSiExiste(ByVal StrIndice As String, Optional ByVal SiDBNullONoExiste As Object = Nothing) As Object
	Try
		If Me.ExisteCampo(StrIndice) Then Return pCampoNum(m_DataTable.Rows(m_indice - 1)(StrIndice), SiDBNullONoExiste)
		Return SiDBNullONoExiste
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Private Function pCampoNum(ByVal Obj As Object, Optional ByVal SiDBNull As Object = Nothing) As Object
	If Obj Is DBNull.Value Then Return SiDBNull
	' IsNumeric also accepts numeric strings, which are returned unchanged as strings; a
	' non-numeric value such as "abc" gives Nothing, not SiDBNull.
	If IsNumeric(Obj) Then Return Obj
	Return Nothing
End Function
Public Function CampoFecha(ByVal StrIndice As String, Optional ByVal SiDBNull As Object = Nothing) As DateTime
	Try
		Return pCampoFecha(m_DataTable.Rows(m_indice - 1)(StrIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoFecha(ByVal IntIndice As Int32, Optional ByVal SiDBNull As Object = Nothing) As DateTime
	Try
		Return pCampoFecha(m_DataTable.Rows(m_indice - 1)(IntIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoAlvavexFecha(ByVal StrIndice As String, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFecha
	Try
		Return pCampoAlvavexFecha(m_DataTable.Rows(m_indice - 1)(StrIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoAlvavexFecha(ByVal IntIndice As Int32, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFecha
	Try
		Return pCampoAlvavexFecha(m_DataTable.Rows(m_indice - 1)(IntIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoAlvavexFechaHora(ByVal StrIndice As String, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFechaHora
	Try
		Return pCampoAlvavexFechaHora(m_DataTable.Rows(m_indice - 1)(StrIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoAlvavexFechaHora(ByVal IntIndice As Int32, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFechaHora
	Try
		Return pCampoAlvavexFechaHora(m_DataTable.Rows(m_indice - 1)(IntIndice), SiDBNull)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function

Private Function pCampoFecha(ByVal Obj As Object, Optional ByVal SiDBNull As Object = Nothing) As DateTime
	' If SiDBNull is left as Nothing, the conversion gives the default DateTime,
	' DateTime.MinValue.
	If Obj Is DBNull.Value Then Return CType(SiDBNull, DateTime)
	' A non-null value is parsed through cALVAVEXFechaHora, and its Fecha is returned.
	Return New cALVAVEXFechaHora(Obj).Fecha
End Function
Private Function pCampoAlvavexFecha(ByVal Obj As Object, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFecha
	' A null field gives a new cALVAVEXFecha from its parameterless constructor; any other value
	' is passed with the "dd/MM/yyyy" pattern.
	If Obj Is DBNull.Value Then Return New cALVAVEXFecha()
	Return New cALVAVEXFecha(Obj, "dd/MM/yyyy", Nothing)
End Function
Private Function pCampoAlvavexFechaHora(ByVal Obj As Object, Optional ByVal SiDBNull As Object = Nothing) As cALVAVEXFechaHora
	If Obj Is DBNull.Value Then Return New cALVAVEXFechaHora()
	Return New cALVAVEXFechaHora(Obj)
End Function

Public Function CampoFechaSiExiste(ByVal IntIndice As Int32, Optional ByVal SiDBNullOrNoExiste As Object = Nothing) As DateTime
	Try
		If Me.ExisteCampo(IntIndice) Then Return Me.CampoFecha(IntIndice, SiDBNullOrNoExiste)
		' A missing column goes through the same conversion, so Nothing gives DateTime.MinValue.
		Return CType(SiDBNullOrNoExiste, DateTime)
	Catch ex As Exception
		Me.TrataExcepcion(ex) : Return Nothing
	End Try
End Function
Public Function CampoFechaSiExiste(ByVal StrIndice As String, Optional ByVal SiDBNullOrNoExiste As Object = Nothing) As DateTime
	If Me.ExisteCampo(StrIndice) Then Return Me.CampoFecha(StrIndice, SiDBNullOrNoExiste)
	Return CType(SiDBNullOrNoExiste, DateTime)
End Function
Public Function CampoAlvavexFechaSiExiste(ByVal StrIndice As String, Optional ByVal SiDBNullOrNoExiste As Object = Nothing) As cALVAVEXFecha
	If Me.ExisteCampo(StrIndice) Then Return Me.CampoAlvavexFecha(StrIndice, SiDBNullOrNoExiste)
	Return CType(SiDBNullOrNoExiste, cALVAVEXFecha)
End Function
Public Function CampoAlvavexFechaHoraSiExiste(ByVal StrIndice As String, Optional ByVal SiDBNullOrNoExiste As Object = Nothing) As cALVAVEXFechaHora
	If Me.ExisteCampo(StrIndice) Then Return Me.CampoAlvavexFechaHora(StrIndice, SiDBNullOrNoExiste)
	Return CType(SiDBNullOrNoExiste, cALVAVEXFechaHora)
End Function
#End Region
''' <summary>Alias de la función :Campo(Indice)</summary>
Public Function Fields(ByVal IntIndice As Int32) As Object
	Return Me.Campo(IntIndice)
End Function
	#Region "    obj DataTable "
Public ReadOnly Property DataTable() As DataTable
	Get
		Return m_DataTable
	End Get
End Property
Public ReadOnly Property DataTables() As DataTable
	Get
		Return m_DataTable
	End Get
End Property
Public Function GetCurrentDataRow() As DataRow
	Return m_DataTable.Rows(m_indice - 1)
End Function
''' <summary>
''' Changes the current row only in the in-memory table; nothing in this class writes it back
''' through cbasedatos.
''' </summary>
Public Sub SetCampo(ByVal indice As String, ByVal valor As Object)
	Try
		m_DataTable.Rows(m_indice - 1)(indice) = valor
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
Public Sub SetCampo(ByVal indice As Int32, ByVal valor As Object)
	Try
		m_DataTable.Rows(m_indice - 1)(indice) = valor
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
Public Sub SetCampo(ByRef indice As String, ByVal valor As Byte())
	Try
		m_DataTable.Rows(m_indice - 1)(indice) = valor
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
Public Sub SetCampo(ByRef indice As Int32, ByVal valor As Byte())
	Try
		m_DataTable.Rows(m_indice - 1)(indice) = valor
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
''' <summary>
''' Commits row states inside the DataTable only, so later reads of those rows report no pending
''' changes.
''' </summary>
Public Sub AcceptChanges()
	Try
		m_DataTable.AcceptChanges()
	Catch ex As Exception
		Me.TrataExcepcion(ex)
	End Try
End Sub
#End Region

Public Sub MoveFirst()
	' With no table the cursor goes to 0, and EOF reports True.
	If m_DataTable IsNot Nothing Then m_indice = 1 Else m_indice = 0
End Sub
Public Sub MoveLast()
	' Puts the cursor on the last row; for an empty table this is 0, and EOF is True.
	If m_DataTable IsNot Nothing Then m_indice = m_DataTable.Rows.Count Else m_indice = 0
End Sub
Public Sub MoveNext()
	If m_DataTable IsNot Nothing Then
		' Advancing stops one past the last row, so repeated calls at the end leave m_indice at
		' Rows.Count + 1.
		If Not Me.EOF Then m_indice += 1
	Else
		m_indice = 0
	End If
End Sub
Public ReadOnly Property EOF() As Boolean
	Get
		Try
			' True when there is no table, no rows, or the cursor is past the last row.
			If m_DataTable Is Nothing Then Return True
			If m_DataTable.Rows.Count <= 0 Then Return True
			If m_indice > m_DataTable.Rows.Count Then Return True
			Return False
		Catch ex As Exception
			Me.TrataExcepcion(ex) : Return True
		End Try
	End Get
End Property

Public Overridable ReadOnly Property Count() As Integer
	Get
		Return m_DataTable.Rows.Count
	End Get
End Property
''' <summary>es el número de páginas que contendría el datatable suponiendo que cada página tiene :PageSize registros
''' si PageSize es 0 entonces esta propiedad devolverá el número de registros en el datatable</summary>
Public Overridable ReadOnly Property PageCount() As Integer
	Get
		If m_PageSize > 0 Then
			' Rounds up: 25 rows with PageSize 10 gives Truncate(2.5) + 1 = 3 pages, while 20 rows
			' gives exactly 2.
			Return Decimal.Truncate(Count / m_PageSize) + IIf(Count Mod m_PageSize > 0, 1, 0)
		Else
			Return Count
		End If
	End Get
End Property
Public Overridable Property AbsolutePage() As Integer
	Get
		If m_PageSize > 0 Then
			' The page of the current row: row 11 with PageSize 10 gives Truncate(10 / 10) + 1 =
			' 2. Without paging the result is always 1.
			Return Decimal.Truncate((m_indice - 1) / m_PageSize) + 1
		End If
		Return 1
	End Get
	Set(ByVal value As Integer)
		' Moves the cursor to the first row of the page, so page 3 with PageSize 10 sets m_indice
		' to 21. Values below 1 go to the first row, values above PageCount go to the last row,
		' and without paging any valid page goes to row 1.
		If value <= 0 Then
			m_indice = IIf(m_DataTable Is Nothing, 0, 1)
		ElseIf value > PageCount Then
			m_indice = Count
		ElseIf m_PageSize > 0 Then
			m_indice = m_PageSize * (value - 1) + 1
		Else
			m_indice = 1
		End If
	End Set
End Property
''' <summary>indica si en la columna Column del datatable hay una coincidencia con Dato</summary>
Public Function ExisteDato(ByVal Dato As Object, ByVal Column As String) As Boolean
	' Saves the cursor so the scan from the first row leaves the caller's position unchanged; it
	' is restored before returning.
	Dim indiceSinDato As Integer = m_indice, Ret As Boolean = False
	Me.MoveFirst()

	' Stops at the first match. A Boolean is compared with CampoBoolSiExiste and a number with
	' CampoNumSiExiste; anything else is compared as lower-cased text, so "ABC" matches "abc".
	Do While Not Me.EOF And Ret = False
		If TypeOf Dato Is Boolean Then
			Ret = CType(Dato, Boolean) = CampoBoolSiExiste(Column, False, False)
		ElseIf IsNumeric(Dato) Then
			Ret = Dato = CampoNumSiExiste(Column, Nothing)
		Else
			Ret = (Dato.ToString().ToLower() = CampoSiExiste(Column, Nothing).ToString().ToLower())
		End If

		' MoveNext also runs after a match, which does no harm because the cursor is restored
		' afterwards.
		Me.MoveNext()
	Loop
	m_indice = indiceSinDato
	Return Ret
End Function
End Class
