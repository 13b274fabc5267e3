Imports System.Diagnostics
Imports System.Runtime.CompilerServices

Public Class Reflection
    ''' <summary>
    ''' Name of the method StackDepth frames above this one: 1, the default, is the method that
    ''' makes the call; 2 is its caller.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetCallingMethodName(Optional ByVal StackDepth As Integer = 1) As String
        Dim Method As System.Reflection.MethodBase = New StackFrame(StackDepth).GetMethod()
        If Method Is Nothing Then Return String.Empty
        Return Method.DeclaringType.Name & "." & Method.Name
    End Function
End Class
