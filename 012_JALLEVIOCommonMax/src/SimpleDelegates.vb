' Declares simple delegate types and a helper that runs a delegate on a control's UI thread.
Imports System.Windows.Forms

''' <summary>
''' This class contains various simple delegates to simplify coding
''' </summary>
Public Class SimpleDelegates
	Public Delegate Sub DelegateVoid()
	Public Delegate Sub DelegateString(ByVal Arg As String)

	Public Delegate Sub DelegateInt(ByVal Arg As Integer)

	Public Delegate Sub DelegateObject(ByVal Arg As Object)
	Public Delegate Sub DelegateBool(ByVal Arg As Boolean)

	''' <summary>
	''' Always passes Args as the only argument, so Del must take exactly one parameter; Invoke
	''' blocks until the UI thread has run the delegate.
	''' </summary>
	Public Shared Sub ExecuteInUIThread(ByVal ctrl As Control, ByVal Del As [Delegate], ByVal Args As Object)
		If ctrl.InvokeRequired Then
			ctrl.Invoke(Del, New Object() {Args})
		Else
			Del.DynamicInvoke(New Object() {Args})
		End If
	End Sub
End Class
