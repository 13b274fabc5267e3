Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Queries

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.AA.DepartmentMaintenance.Queries", GetType(Queries).Assembly)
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

        Friend Shared ReadOnly Property ActivateDep() As String
            Get
                Return ResourceManager.GetString("ActivateDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddDepAccess() As String
            Get
                Return ResourceManager.GetString("AddDepAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbColors() As String
            Get
                Return ResourceManager.GetString("cbColors", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbEksport() As String
            Get
                Return ResourceManager.GetString("cbEksport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbFirma() As String
            Get
                Return ResourceManager.GetString("cbFirma", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbGroups() As String
            Get
                Return ResourceManager.GetString("cbGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbKommune() As String
            Get
                Return ResourceManager.GetString("cbKommune", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbOverDeps() As String
            Get
                Return ResourceManager.GetString("cbOverDeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cbType() As String
            Get
                Return ResourceManager.GetString("cbType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckAccess() As String
            Get
                Return ResourceManager.GetString("CheckAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckAdmin() As String
            Get
                Return ResourceManager.GetString("CheckAdmin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckExistingSubDeps() As String
            Get
                Return ResourceManager.GetString("CheckExistingSubDeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckExistingWorkers() As String
            Get
                Return ResourceManager.GetString("CheckExistingWorkers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckFormConfig() As String
            Get
                Return ResourceManager.GetString("CheckFormConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckNummerExists() As String
            Get
                Return ResourceManager.GetString("CheckNummerExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckPrivileges() As String
            Get
                Return ResourceManager.GetString("CheckPrivileges", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckUnique() As String
            Get
                Return ResourceManager.GetString("CheckUnique", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckUniqueEdit() As String
            Get
                Return ResourceManager.GetString("CheckUniqueEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeactivateDep() As String
            Get
                Return ResourceManager.GetString("DeactivateDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteAccess() As String
            Get
                Return ResourceManager.GetString("DeleteAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteDepartment() As String
            Get
                Return ResourceManager.GetString("DeleteDepartment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DetDepsAccess() As String
            Get
                Return ResourceManager.GetString("DetDepsAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetAccessibleDeps() As String
            Get
                Return ResourceManager.GetString("GetAccessibleDeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetActivDescription() As String
            Get
                Return ResourceManager.GetString("GetActivDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetColors() As String
            Get
                Return ResourceManager.GetString("GetColors", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDep() As String
            Get
                Return ResourceManager.GetString("GetDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepsForTree() As String
            Get
                Return ResourceManager.GetString("GetDepsForTree", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepsForTreeAccess() As String
            Get
                Return ResourceManager.GetString("GetDepsForTreeAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepsSchema() As String
            Get
                Return ResourceManager.GetString("GetDepsSchema", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepTable() As String
            Get
                Return ResourceManager.GetString("GetDepTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepTableAccess() As String
            Get
                Return ResourceManager.GetString("GetDepTableAccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepTableActive() As String
            Get
                Return ResourceManager.GetString("GetDepTableActive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDepTableInactive() As String
            Get
                Return ResourceManager.GetString("GetDepTableInactive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFirma() As String
            Get
                Return ResourceManager.GetString("GetFirma", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFirmaName() As String
            Get
                Return ResourceManager.GetString("GetFirmaName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFormSettings() As String
            Get
                Return ResourceManager.GetString("GetFormSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFormSettingsUser() As String
            Get
                Return ResourceManager.GetString("GetFormSettingsUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetGridSettings() As String
            Get
                Return ResourceManager.GetString("GetGridSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetGroups() As String
            Get
                Return ResourceManager.GetString("GetGroups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetKlokkeAvdList() As String
            Get
                Return ResourceManager.GetString("GetKlokkeAvdList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetKommune() As String
            Get
                Return ResourceManager.GetString("GetKommune", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetOverDeps() As String
            Get
                Return ResourceManager.GetString("GetOverDeps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetSettings() As String
            Get
                Return ResourceManager.GetString("GetSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetSugestedAVD_NR() As String
            Get
                Return ResourceManager.GetString("GetSugestedAVD_NR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetUsers() As String
            Get
                Return ResourceManager.GetString("GetUsers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InsertDep() As String
            Get
                Return ResourceManager.GetString("InsertDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InsertFormSettings() As String
            Get
                Return ResourceManager.GetString("InsertFormSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RestoreDep() As String
            Get
                Return ResourceManager.GetString("RestoreDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveSettings() As String
            Get
                Return ResourceManager.GetString("SaveSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuggestKlokkeAvd() As String
            Get
                Return ResourceManager.GetString("SuggestKlokkeAvd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateDep() As String
            Get
                Return ResourceManager.GetString("UpdateDep", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateFormSettings() As String
            Get
                Return ResourceManager.GetString("UpdateFormSettings", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
