' Looks up message text by key in the executing assembly's embedded resources, returning an empty
' string when the lookup throws.
Imports System.Windows.Forms

Public Class MsgBoxSourceFile

    Public Shared Function GetString(ByVal item As String) As String
        Try
            Dim ResourceManager As System.Resources.ResourceManager
            ResourceManager = New System.Resources.ResourceManager("JALLEVIO.CYLEBEX.CMSclient.Messages", System.Reflection.Assembly.GetExecutingAssembly())
            Return ResourceManager.GetString(item)
        Catch
        End Try
        ' A key that is simply absent returns Nothing above, not this empty string.
        Return ""
    End Function
End Class
