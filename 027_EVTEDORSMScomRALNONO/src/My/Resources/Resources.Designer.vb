Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Class Resources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.RALNONO.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property GoLtr() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GoLtr", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property globeGIFanime() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("globeGIFanime", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
