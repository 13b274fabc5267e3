Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Class Resources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JALLEVIO.ActivationForms.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property color_sample() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("color_sample"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
