Namespace My.Resources
    
'''<summary>
'''  Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Friend Class SelectQueries
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Devuelve la instancia de ResourceManager almacenada en caché utilizada por esta clase.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.Msgs.SelectQueries", GetType(SelectQueries).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Reemplaza la propiedad CurrentUICulture del subproceso actual para todas las
    '''  búsquedas de recursos mediante esta clase de recurso fuertemente tipado.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllListDepartments() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllListDepartments", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllListPerson() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllListPerson", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllListTerminals() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllListTerminals", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllMsgDepartment() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllMsgDepartment", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllMsgPersonal() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllMsgPersonal", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_AllMsgWelcome() As String
        Get
            Return ResourceManager.GetString("BRARALIX_AllMsgWelcome", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DefMsgSelectString() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DefMsgSelectString", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListDepartmentEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListDepartmentEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListDepartmentStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListDepartmentStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListPersonEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListPersonEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListPersonStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListPersonStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListTerminalsEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListTerminalsEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepListTerminalsStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepListTerminalsStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgDepartmentEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgDepartmentEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgDepartmentStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgDepartmentStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgPersonalEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgPersonalEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgPersonalStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgPersonalStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgWelcomeEnd() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgWelcomeEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BRARALIX_DepMsgWelcomeStart() As String
        Get
            Return ResourceManager.GetString("BRARALIX_DepMsgWelcomeStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllListDepartments() As String
        Get
            Return ResourceManager.GetString("SysX_AllListDepartments", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllListPerson() As String
        Get
            Return ResourceManager.GetString("SysX_AllListPerson", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllListTerminals() As String
        Get
            Return ResourceManager.GetString("SysX_AllListTerminals", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllMsgDepartment() As String
        Get
            Return ResourceManager.GetString("SysX_AllMsgDepartment", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllMsgPersonal() As String
        Get
            Return ResourceManager.GetString("SysX_AllMsgPersonal", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_AllMsgWelcome() As String
        Get
            Return ResourceManager.GetString("SysX_AllMsgWelcome", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DefMsgSelectString() As String
        Get
            Return ResourceManager.GetString("SysX_DefMsgSelectString", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListDepartmentEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepListDepartmentEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListDepartmentStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepListDepartmentStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListPersonEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepListPersonEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListPersonStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepListPersonStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListTerminalsEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepListTerminalsEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepListTerminalsStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepListTerminalsStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgDepartmentEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgDepartmentEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgDepartmentStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgDepartmentStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgPersonalEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgPersonalEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgPersonalStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgPersonalStart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgWelcomeEnd() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgWelcomeEnd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SysX_DepMsgWelcomeStart() As String
        Get
            Return ResourceManager.GetString("SysX_DepMsgWelcomeStart", resourceCulture)
        End Get
    End Property
End Class
End Namespace
