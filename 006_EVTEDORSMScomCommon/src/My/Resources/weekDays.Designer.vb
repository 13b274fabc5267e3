Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Short day names for the SMS date line.
    '''</summary>
    Friend Class weekDays

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.Common.weekDays", GetType(weekDays).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tuesday() As String
            Get
                Return ResourceManager.GetString("Tuesday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Wednesday() As String
            Get
                Return ResourceManager.GetString("Wednesday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Saturday() As String
            Get
                Return ResourceManager.GetString("Saturday", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
