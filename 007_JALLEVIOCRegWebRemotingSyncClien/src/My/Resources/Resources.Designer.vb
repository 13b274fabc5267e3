Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Messages
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CRegWeb.Remoting.SyncClient.Messages", GetType(Messages).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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
        
        Friend Shared ReadOnly Property txtClockingsRetrieving() As String
            Get
                Return ResourceManager.GetString("txtClockingsRetrieving", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClockingsSaving() As String
            Get
                Return ResourceManager.GetString("txtClockingsSaving", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClockingsStartGathering() As String
            Get
                Return ResourceManager.GetString("txtClockingsStartGathering", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtCommentFailed() As String
            Get
                Return ResourceManager.GetString("txtCommentFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtComplete() As String
            Get
                Return ResourceManager.GetString("txtComplete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtPreparingData() As String
            Get
                Return ResourceManager.GetString("txtPreparingData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtRemoteConnectFailed() As String
            Get
                Return ResourceManager.GetString("txtRemoteConnectFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtRemoteConnecting() As String
            Get
                Return ResourceManager.GetString("txtRemoteConnecting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtSendingStatus() As String
            Get
                Return ResourceManager.GetString("txtSendingStatus", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Log_Progress
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CRegWeb.Remoting.SyncClient.Log_Progress", GetType(Log_Progress).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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
        
        Friend Shared ReadOnly Property InitializeDataStart() As String
            Get
                Return ResourceManager.GetString("InitializeDataStart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitializeDataSuccess() As String
            Get
                Return ResourceManager.GetString("InitializeDataSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitializeRemoteChannelStart() As String
            Get
                Return ResourceManager.GetString("InitializeRemoteChannelStart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitializeRemoteChannelSuccess() As String
            Get
                Return ResourceManager.GetString("InitializeRemoteChannelSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitializeTermianlTableSuccess() As String
            Get
                Return ResourceManager.GetString("InitializeTermianlTableSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitializeTerminalTablesStart() As String
            Get
                Return ResourceManager.GetString("InitializeTerminalTablesStart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemoteProxyAcquire() As String
            Get
                Return ResourceManager.GetString("RemoteProxyAcquire", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemoteProxyAcquireSuccess() As String
            Get
                Return ResourceManager.GetString("RemoteProxyAcquireSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SessionEnd() As String
            Get
                Return ResourceManager.GetString("SessionEnd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SessionStart() As String
            Get
                Return ResourceManager.GetString("SessionStart", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ThreadAbort() As String
            Get
                Return ResourceManager.GetString("ThreadAbort", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Exceptions
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CRegWeb.Remoting.SyncClient.Exceptions", GetType(Exceptions).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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
        
        Friend Shared ReadOnly Property ActionResultTitle() As String
            Get
                Return ResourceManager.GetString("ActionResultTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActionTakingTitle() As String
            Get
                Return ResourceManager.GetString("ActionTakingTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExceptionOccured() As String
            Get
                Return ResourceManager.GetString("ExceptionOccured", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidTableArgument() As String
            Get
                Return ResourceManager.GetString("InvalidTableArgument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property prevClockingsNull() As String
            Get
                Return ResourceManager.GetString("prevClockingsNull", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property prevConnStrEmpty() As String
            Get
                Return ResourceManager.GetString("prevConnStrEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PreventedError() As String
            Get
                Return ResourceManager.GetString("PreventedError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property prevNoTables() As String
            Get
                Return ResourceManager.GetString("prevNoTables", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property prevNoTablesToSend() As String
            Get
                Return ResourceManager.GetString("prevNoTablesToSend", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Grid_reports
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CRegWeb.Remoting.SyncClient.Grid reports", GetType(Grid_reports).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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
        
        Friend Shared ReadOnly Property txtAbortedByUser() As String
            Get
                Return ResourceManager.GetString("txtAbortedByUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClientErrorTemplate() As String
            Get
                Return ResourceManager.GetString("txtClientErrorTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClientExceptionTemplate() As String
            Get
                Return ResourceManager.GetString("txtClientExceptionTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClockingsNull() As String
            Get
                Return ResourceManager.GetString("txtClockingsNull", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClockingsReplyFailed() As String
            Get
                Return ResourceManager.GetString("txtClockingsReplyFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtClockingsSaveError() As String
            Get
                Return ResourceManager.GetString("txtClockingsSaveError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtFailGetProxy() As String
            Get
                Return ResourceManager.GetString("txtFailGetProxy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtGlobalErrorInit() As String
            Get
                Return ResourceManager.GetString("txtGlobalErrorInit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtGlobalErrorNetwork() As String
            Get
                Return ResourceManager.GetString("txtGlobalErrorNetwork", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtHostErrorTemplate() As String
            Get
                Return ResourceManager.GetString("txtHostErrorTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtHostExceptionTemplate() As String
            Get
                Return ResourceManager.GetString("txtHostExceptionTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtHostTestFails() As String
            Get
                Return ResourceManager.GetString("txtHostTestFails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txtInnerException() As String
            Get
                Return ResourceManager.GetString("txtInnerException", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
