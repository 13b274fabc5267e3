Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Class debugText

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.BRARALIX.DBActions.debugText", GetType(debugText).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property queryConnectionNotOpened() As String
            Get
                Return ResourceManager.GetString("queryConnectionNotOpened", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updateFailed() As String
            Get
                Return ResourceManager.GetString("updateFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property queryConnectionNotClosed() As String
            Get
                Return ResourceManager.GetString("queryConnectionNotClosed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property queryWithParamConvertError() As String
            Get
                Return ResourceManager.GetString("queryWithParamConvertError", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
