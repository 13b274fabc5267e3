Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Class Messages

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.BRARALIX.DBActions.Messages", GetType(Messages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property msg_GetIDArray_WrongArgumentException2() As String
            Get
                Return ResourceManager.GetString("msg_GetIDArray_WrongArgumentException2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msg_EmptySchedule() As String
            Get
                Return ResourceManager.GetString("msg_EmptySchedule", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
