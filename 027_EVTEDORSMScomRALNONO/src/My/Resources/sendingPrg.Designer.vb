Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Class sendingPrg

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.RALNONO.sendingPrg", GetType(sendingPrg).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property beforeSending() As String
            Get
                Return ResourceManager.GetString("beforeSending", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startSending() As String
            Get
                Return ResourceManager.GetString("startSending", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendingStatus() As String
            Get
                Return ResourceManager.GetString("sendingStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendingFailed() As String
            Get
                Return ResourceManager.GetString("sendingFailed", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
