Imports System.Globalization
Imports System.Threading

''' <summary>
''' Sets the current culture of this thread until disposed, as the library's callers run it.
''' </summary>
Public NotInheritable Class Cultura
    Implements IDisposable

    Private ReadOnly pAnterior As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New(ByVal Nombre As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo(Nombre)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = pAnterior
    End Sub

End Class
