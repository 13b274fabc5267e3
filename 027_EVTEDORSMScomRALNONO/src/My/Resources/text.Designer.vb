Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class text

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.RALNONO.text", GetType(text).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Departments() As String
            Get
                Return ResourceManager.GetString("Departments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property maxLenght() As String
            Get
                Return ResourceManager.GetString("maxLenght", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MyGroups() As String
            Get
                Return ResourceManager.GetString("MyGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendInfoSMS() As String
            Get
                Return ResourceManager.GetString("sendInfoSMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendSchFormCaption() As String
            Get
                Return ResourceManager.GetString("sendSchFormCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendSchSMS() As String
            Get
                Return ResourceManager.GetString("sendSchSMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMStextChr() As String
            Get
                Return ResourceManager.GetString("SMStextChr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMStextChrs() As String
            Get
                Return ResourceManager.GetString("SMStextChrs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMStextSMScount() As String
            Get
                Return ResourceManager.GetString("SMStextSMScount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMStextSMSsCount() As String
            Get
                Return ResourceManager.GetString("SMStextSMSsCount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property status() As String
            Get
                Return ResourceManager.GetString("status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnicodeChar() As String
            Get
                Return ResourceManager.GetString("UnicodeChar", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
