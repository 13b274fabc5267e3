Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Dialogs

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.AA.DepartmentMaintenance.Dialogs", GetType(Dialogs).Assembly)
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

        Friend Shared ReadOnly Property dlgInactivateCaption() As String
            Get
                Return ResourceManager.GetString("dlgInactivateCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInactivateDepartmentsFoundCaption() As String
            Get
                Return ResourceManager.GetString("dlgInactivateDepartmentsFoundCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInactivateDepartmentsFoundText() As String
            Get
                Return ResourceManager.GetString("dlgInactivateDepartmentsFoundText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInactivateText() As String
            Get
                Return ResourceManager.GetString("dlgInactivateText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInactivateWorkersFoundCaption() As String
            Get
                Return ResourceManager.GetString("dlgInactivateWorkersFoundCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInactivateWorkersFoundText() As String
            Get
                Return ResourceManager.GetString("dlgInactivateWorkersFoundText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInvalidSelectedRowCaption() As String
            Get
                Return ResourceManager.GetString("dlgInvalidSelectedRowCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgInvalidSelectedRowText() As String
            Get
                Return ResourceManager.GetString("dlgInvalidSelectedRowText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgNoDepRetrievedCaption() As String
            Get
                Return ResourceManager.GetString("dlgNoDepRetrievedCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgNoDepRetrievedText() As String
            Get
                Return ResourceManager.GetString("dlgNoDepRetrievedText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgUnseccessfulRefreshCaption() As String
            Get
                Return ResourceManager.GetString("dlgUnseccessfulRefreshCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgUnseccessfulRefreshText() As String
            Get
                Return ResourceManager.GetString("dlgUnseccessfulRefreshText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgDepNotModified() As String
            Get
                Return ResourceManager.GetString("msgDepNotModified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgDuplicateDetected() As String
            Get
                Return ResourceManager.GetString("msgDuplicateDetected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgEmptyNotAllowed() As String
            Get
                Return ResourceManager.GetString("msgEmptyNotAllowed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgNoRowsAreSelected() As String
            Get
                Return ResourceManager.GetString("msgNoRowsAreSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgShouldHaveNumeric() As String
            Get
                Return ResourceManager.GetString("msgShouldHaveNumeric", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
