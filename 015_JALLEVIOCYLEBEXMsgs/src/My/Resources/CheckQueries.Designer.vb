Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class CheckQueries

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.Msgs.CheckQueries", GetType(CheckQueries).Assembly)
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

        Friend Shared ReadOnly Property CheckDateTime() As String
            Get
                Return ResourceManager.GetString("CheckDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckExtractDate() As String
            Get
                Return ResourceManager.GetString("CheckExtractDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckExtractTime() As String
            Get
                Return ResourceManager.GetString("CheckExtractTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckInsert() As String
            Get
                Return ResourceManager.GetString("CheckInsert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckInsertDefault() As String
            Get
                Return ResourceManager.GetString("CheckInsertDefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckInTimeInterval() As String
            Get
                Return ResourceManager.GetString("CheckInTimeInterval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckIsOverlap() As String
            Get
                Return ResourceManager.GetString("CheckIsOverlap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckNewMessage() As String
            Get
                Return ResourceManager.GetString("CheckNewMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckTable() As String
            Get
                Return ResourceManager.GetString("CheckTable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckUpdate() As String
            Get
                Return ResourceManager.GetString("CheckUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckUpdateDefault() As String
            Get
                Return ResourceManager.GetString("CheckUpdateDefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateCheckDateTime() As String
            Get
                Return ResourceManager.GetString("CreateCheckDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateCheckMessage() As String
            Get
                Return ResourceManager.GetString("CreateCheckMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateExtractDate() As String
            Get
                Return ResourceManager.GetString("CreateExtractDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateExtractTime() As String
            Get
                Return ResourceManager.GetString("CreateExtractTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateInsert() As String
            Get
                Return ResourceManager.GetString("CreateInsert", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateInsertDefault() As String
            Get
                Return ResourceManager.GetString("CreateInsertDefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateInTimeInterval() As String
            Get
                Return ResourceManager.GetString("CreateInTimeInterval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateIsOverlap() As String
            Get
                Return ResourceManager.GetString("CreateIsOverlap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateMsg() As String
            Get
                Return ResourceManager.GetString("CreateMsg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateMsgPK() As String
            Get
                Return ResourceManager.GetString("CreateMsgPK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateUpdate() As String
            Get
                Return ResourceManager.GetString("CreateUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateUpdateDefault() As String
            Get
                Return ResourceManager.GetString("CreateUpdateDefault", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckDepartment() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckDepartment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckKlokker() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckKlokker", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckPerson() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckPerson", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckReceiverDepartment() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckReceiverDepartment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckReceiverPerson() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckReceiverPerson", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckReceiverTerminal() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckReceiverTerminal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BRARALIX_CheckTilgang() As String
            Get
                Return ResourceManager.GetString("BRARALIX_CheckTilgang", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckDepartment() As String
            Get
                Return ResourceManager.GetString("SysX_CheckDepartment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckPerson() As String
            Get
                Return ResourceManager.GetString("SysX_CheckPerson", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckReceiverDepartment() As String
            Get
                Return ResourceManager.GetString("SysX_CheckReceiverDepartment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckReceiverPerson() As String
            Get
                Return ResourceManager.GetString("SysX_CheckReceiverPerson", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckReceiverTerminal() As String
            Get
                Return ResourceManager.GetString("SysX_CheckReceiverTerminal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SysX_CheckTerminals() As String
            Get
                Return ResourceManager.GetString("SysX_CheckTerminals", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
