Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Texts written to the client's log files.
    '''</summary>
    Friend Class logText

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.CMSclient.logText", GetType(logText).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property sendingStartFailed() As String
            Get
                Return ResourceManager.GetString("sendingStartFailed")
            End Get
        End Property
    End Class
End Namespace
