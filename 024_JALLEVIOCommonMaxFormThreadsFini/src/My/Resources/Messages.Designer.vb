Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Messages

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JALLEVIO.Common.Max.FormThreadsFinish.Messages", GetType(Messages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property InfoJobsAreRunning() As String
            Get
                Return ResourceManager.GetString("InfoJobsAreRunning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoFinishTimedOut() As String
            Get
                Return ResourceManager.GetString("InfoFinishTimedOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoAbortPending() As String
            Get
                Return ResourceManager.GetString("InfoAbortPending", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InfoBeforeClosing() As String
            Get
                Return ResourceManager.GetString("InfoBeforeClosing", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
