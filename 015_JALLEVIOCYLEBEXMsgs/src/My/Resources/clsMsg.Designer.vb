Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  En klasse til søgning efter lokaliserede strenge osv.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class clsMsg

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returnerer den cachelagrede ResourceManager-forekomst, der bruges af denne klasse.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.Msgs.clsMsg", GetType(clsMsg).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Tilsidesætter den aktuelle trådcurrentUICulture-egenskab for alle
        '''  ressourceopslag, der bruger denne stærkt indtastede ressourceklasse.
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

        Friend Shared ReadOnly Property Error1() As String
            Get
                Return ResourceManager.GetString("Error1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error2() As String
            Get
                Return ResourceManager.GetString("Error2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error3() As String
            Get
                Return ResourceManager.GetString("Error3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error4() As String
            Get
                Return ResourceManager.GetString("Error4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error5() As String
            Get
                Return ResourceManager.GetString("Error5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorTitle() As String
            Get
                Return ResourceManager.GetString("ErrorTitle", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
