Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Text

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.ActivationForms.Text", GetType(Text).Assembly)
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

        Friend Shared ReadOnly Property ask_btnCancel() As String
            Get
                Return ResourceManager.GetString("ask_btnCancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_btnOK() As String
            Get
                Return ResourceManager.GetString("ask_btnOK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_header() As String
            Get
                Return ResourceManager.GetString("ask_header", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_mail() As String
            Get
                Return ResourceManager.GetString("ask_mail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_mail_adress() As String
            Get
                Return ResourceManager.GetString("ask_mail_adress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_web() As String
            Get
                Return ResourceManager.GetString("ask_web", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ask_web_adress() As String
            Get
                Return ResourceManager.GetString("ask_web_adress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checking_btnOK() As String
            Get
                Return ResourceManager.GetString("checking_btnOK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property checking_header() As String
            Get
                Return ResourceManager.GetString("checking_header", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fail_btnCancel() As String
            Get
                Return ResourceManager.GetString("fail_btnCancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fail_btnOK() As String
            Get
                Return ResourceManager.GetString("fail_btnOK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property fail_header() As String
            Get
                Return ResourceManager.GetString("fail_header", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msg_app_exception_text() As String
            Get
                Return ResourceManager.GetString("msg_app_exception_text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msg_app_excetion_caption() As String
            Get
                Return ResourceManager.GetString("msg_app_excetion_caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msg_rem_exception_caption() As String
            Get
                Return ResourceManager.GetString("msg_rem_exception_caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msg_rem_exception_text() As String
            Get
                Return ResourceManager.GetString("msg_rem_exception_text", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property suc_btnOK() As String
            Get
                Return ResourceManager.GetString("suc_btnOK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property suc_header() As String
            Get
                Return ResourceManager.GetString("suc_header", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property top_header() As String
            Get
                Return ResourceManager.GetString("top_header", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
