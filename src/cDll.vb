' Invokes a method chosen by name at run time, either on a COM object created from a class name or
' as a static method of a type loaded from an assembly file. Every failure is caught and reported
' as Nothing, the same result as a method that returns Nothing.
Option Explicit On

Public Class cDll

    ''' <summary>
    ''' Executa un funciò del tipo " Function Proves(Val As String) As String "
    ''' </summary>
    ''' <param name="ClassName"></param>
    ''' <param name="Metodo"></param>
    ''' <param name="Parametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ExecuteFuncDllCom(ByVal ClassName As String, ByVal Metodo As String, ByRef Parametros() As Object) As Object
        Try
            Return CallByName(CreateObject(ClassName), Metodo, CallType.Method, Parametros)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function ExecuteFuncDllNet(ByVal RutaDll As String, ByVal ClassName As String, ByVal Metodo As String, ByVal ParamArray Parametros() As Object) As Object
        Try
            Dim Tipo As Type = Nothing
            Dim Types() As Type = System.Reflection.Assembly.LoadFrom(RutaDll).GetTypes
            For i As Integer = 0 To Types.Length - 1
                ' Matches the simple type name case-sensitively, ignoring the namespace; the first
                ' match wins.
                If Types(i).Name = ClassName Then
                    Tipo = Types(i)
                    Exit For
                End If
            Next
            If Tipo Is Nothing Then
                Return Nothing
            End If
            Dim myMethodInfo As System.Reflection.MethodInfo
            myMethodInfo = Tipo.GetMethod(Metodo)
            If myMethodInfo Is Nothing Then
                Return Nothing
            End If
            ' The target is Nothing, so only static methods succeed; an instance method, wrong
            ' arguments or an ambiguous overload throws and ends as Nothing.
            Return myMethodInfo.Invoke(Nothing, Reflection.BindingFlags.Static Or Reflection.BindingFlags.InvokeMethod, Nothing, Parametros, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
