Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class Messages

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.CMSclient.Messages", GetType(Messages).Assembly)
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

        Friend Shared ReadOnly Property BUT_ABORT() As String
            Get
                Return ResourceManager.GetString("BUT_ABORT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_CANCEL() As String
            Get
                Return ResourceManager.GetString("BUT_CANCEL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_IGNORE() As String
            Get
                Return ResourceManager.GetString("BUT_IGNORE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_NO() As String
            Get
                Return ResourceManager.GetString("BUT_NO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_OK() As String
            Get
                Return ResourceManager.GetString("BUT_OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_RETRY() As String
            Get
                Return ResourceManager.GetString("BUT_RETRY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BUT_YES() As String
            Get
                Return ResourceManager.GetString("BUT_YES", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captAbout() As String
            Get
                Return ResourceManager.GetString("captAbout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captConnectionFailed() As String
            Get
                Return ResourceManager.GetString("captConnectionFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captFrmClose() As String
            Get
                Return ResourceManager.GetString("captFrmClose", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captFrmShow() As String
            Get
                Return ResourceManager.GetString("captFrmShow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetAllDepartmentsError() As String
            Get
                Return ResourceManager.GetString("captGetAllDepartmentsError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetClockExit() As String
            Get
                Return ResourceManager.GetString("captGetClockExit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetClockLoadError() As String
            Get
                Return ResourceManager.GetString("captGetClockLoadError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetClockStartEr() As String
            Get
                Return ResourceManager.GetString("captGetClockStartEr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetClockToCMS() As String
            Get
                Return ResourceManager.GetString("captGetClockToCMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetCMSipEr() As String
            Get
                Return ResourceManager.GetString("captGetCMSipEr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captGetQueryList() As String
            Get
                Return ResourceManager.GetString("captGetQueryList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captListEmpty() As String
            Get
                Return ResourceManager.GetString("captListEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captNoLogFile() As String
            Get
                Return ResourceManager.GetString("captNoLogFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captReceiveMessageError() As String
            Get
                Return ResourceManager.GetString("captReceiveMessageError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captSendDataError() As String
            Get
                Return ResourceManager.GetString("captSendDataError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captSendingResult() As String
            Get
                Return ResourceManager.GetString("captSendingResult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captSendTable1() As String
            Get
                Return ResourceManager.GetString("captSendTable1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captSendTable3() As String
            Get
                Return ResourceManager.GetString("captSendTable3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property captTimeOut() As String
            Get
                Return ResourceManager.GetString("captTimeOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colComments() As String
            Get
                Return ResourceManager.GetString("colComments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colStatus() As String
            Get
                Return ResourceManager.GetString("colStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colTableName() As String
            Get
                Return ResourceManager.GetString("colTableName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colTermIP() As String
            Get
                Return ResourceManager.GetString("colTermIP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property colTermName() As String
            Get
                Return ResourceManager.GetString("colTermName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logCaption() As String
            Get
                Return ResourceManager.GetString("logCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logClosing() As String
            Get
                Return ResourceManager.GetString("logClosing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logConnectionLost() As String
            Get
                Return ResourceManager.GetString("logConnectionLost", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property logRealeseFailed() As String
            Get
                Return ResourceManager.GetString("logRealeseFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property POKcomNoSettings() As String
            Get
                Return ResourceManager.GetString("POKcomNoSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property POKcomNoSQLqueries() As String
            Get
                Return ResourceManager.GetString("POKcomNoSQLqueries", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgNotif_getClock() As String
            Get
                Return ResourceManager.GetString("prgNotif_getClock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgNotif0() As String
            Get
                Return ResourceManager.GetString("prgNotif0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgNotif1() As String
            Get
                Return ResourceManager.GetString("prgNotif1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgNotif1_0() As String
            Get
                Return ResourceManager.GetString("prgNotif1_0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock0() As String
            Get
                Return ResourceManager.GetString("prgText_getClock0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock1() As String
            Get
                Return ResourceManager.GetString("prgText_getClock1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock2() As String
            Get
                Return ResourceManager.GetString("prgText_getClock2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock3() As String
            Get
                Return ResourceManager.GetString("prgText_getClock3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock4() As String
            Get
                Return ResourceManager.GetString("prgText_getClock4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText_getClock5() As String
            Get
                Return ResourceManager.GetString("prgText_getClock5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText0_0() As String
            Get
                Return ResourceManager.GetString("prgText0_0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText0_1() As String
            Get
                Return ResourceManager.GetString("prgText0_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText0_2() As String
            Get
                Return ResourceManager.GetString("prgText0_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText0_3() As String
            Get
                Return ResourceManager.GetString("prgText0_3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText1_0() As String
            Get
                Return ResourceManager.GetString("prgText1_0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText1_0_0() As String
            Get
                Return ResourceManager.GetString("prgText1_0_0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText1_1() As String
            Get
                Return ResourceManager.GetString("prgText1_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText1_2() As String
            Get
                Return ResourceManager.GetString("prgText1_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prgText1_3() As String
            Get
                Return ResourceManager.GetString("prgText1_3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableDepartments() As String
            Get
                Return ResourceManager.GetString("tableDepartments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableEmployees() As String
            Get
                Return ResourceManager.GetString("tableEmployees", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableMessages() As String
            Get
                Return ResourceManager.GetString("tableMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNameDepartments() As String
            Get
                Return ResourceManager.GetString("tableNameDepartments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNameEmployees() As String
            Get
                Return ResourceManager.GetString("tableNameEmployees", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNameMessages() As String
            Get
                Return ResourceManager.GetString("tableNameMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNamePlannedBreaks() As String
            Get
                Return ResourceManager.GetString("tableNamePlannedBreaks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNameSchedules() As String
            Get
                Return ResourceManager.GetString("tableNameSchedules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableNameTimeBanks() As String
            Get
                Return ResourceManager.GetString("tableNameTimeBanks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tablePlannedBreaks() As String
            Get
                Return ResourceManager.GetString("tablePlannedBreaks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableSchedules() As String
            Get
                Return ResourceManager.GetString("tableSchedules", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tableTimeBanks() As String
            Get
                Return ResourceManager.GetString("tableTimeBanks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtAbout() As String
            Get
                Return ResourceManager.GetString("txtAbout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtAllTerm() As String
            Get
                Return ResourceManager.GetString("txtAllTerm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtClockings() As String
            Get
                Return ResourceManager.GetString("txtClockings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtClosingApp() As String
            Get
                Return ResourceManager.GetString("txtClosingApp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtCMSConnectionFail() As String
            Get
                Return ResourceManager.GetString("txtCMSConnectionFail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtCollecting() As String
            Get
                Return ResourceManager.GetString("txtCollecting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtConnectionFailed() As String
            Get
                Return ResourceManager.GetString("txtConnectionFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtConnectionTimeout() As String
            Get
                Return ResourceManager.GetString("txtConnectionTimeout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtError() As String
            Get
                Return ResourceManager.GetString("txtError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtExitForm() As String
            Get
                Return ResourceManager.GetString("txtExitForm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtFailed() As String
            Get
                Return ResourceManager.GetString("txtFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtFailedToGetData() As String
            Get
                Return ResourceManager.GetString("txtFailedToGetData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtFrmClose() As String
            Get
                Return ResourceManager.GetString("txtFrmClose", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetAllDepartmentsError() As String
            Get
                Return ResourceManager.GetString("txtGetAllDepartmentsError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetClockCMSReply() As String
            Get
                Return ResourceManager.GetString("txtGetClockCMSReply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetClockExit() As String
            Get
                Return ResourceManager.GetString("txtGetClockExit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetClockTermNotif() As String
            Get
                Return ResourceManager.GetString("txtGetClockTermNotif", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetClockTermPrg() As String
            Get
                Return ResourceManager.GetString("txtGetClockTermPrg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetClockToCMS() As String
            Get
                Return ResourceManager.GetString("txtGetClockToCMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetCMSipEr() As String
            Get
                Return ResourceManager.GetString("txtGetCMSipEr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtGetQueryList() As String
            Get
                Return ResourceManager.GetString("txtGetQueryList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtListEmpty() As String
            Get
                Return ResourceManager.GetString("txtListEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtMsgCorrupted() As String
            Get
                Return ResourceManager.GetString("txtMsgCorrupted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtNoData() As String
            Get
                Return ResourceManager.GetString("txtNoData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtNoLogFile() As String
            Get
                Return ResourceManager.GetString("txtNoLogFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtNoSuchData() As String
            Get
                Return ResourceManager.GetString("txtNoSuchData", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtOffLine() As String
            Get
                Return ResourceManager.GetString("txtOffLine", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtReceivedClock() As String
            Get
                Return ResourceManager.GetString("txtReceivedClock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtReceiveMessageError() As String
            Get
                Return ResourceManager.GetString("txtReceiveMessageError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRejected() As String
            Get
                Return ResourceManager.GetString("txtRejected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRemoteTimeoutCaption() As String
            Get
                Return ResourceManager.GetString("txtRemoteTimeoutCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRemoteTimeoutText() As String
            Get
                Return ResourceManager.GetString("txtRemoteTimeoutText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRequestResultAverage() As String
            Get
                Return ResourceManager.GetString("txtRequestResultAverage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRequestResultComplete() As String
            Get
                Return ResourceManager.GetString("txtRequestResultComplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRequestResultFailed() As String
            Get
                Return ResourceManager.GetString("txtRequestResultFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtRequestResultSuccess() As String
            Get
                Return ResourceManager.GetString("txtRequestResultSuccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtResendCount() As String
            Get
                Return ResourceManager.GetString("txtResendCount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendDataError() As String
            Get
                Return ResourceManager.GetString("txtSendDataError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendingResult() As String
            Get
                Return ResourceManager.GetString("txtSendingResult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendResultAverage() As String
            Get
                Return ResourceManager.GetString("txtSendResultAverage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendResultComplete() As String
            Get
                Return ResourceManager.GetString("txtSendResultComplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendResultFailed() As String
            Get
                Return ResourceManager.GetString("txtSendResultFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendResultSuccess() As String
            Get
                Return ResourceManager.GetString("txtSendResultSuccess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendTables1() As String
            Get
                Return ResourceManager.GetString("txtSendTables1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendTables2() As String
            Get
                Return ResourceManager.GetString("txtSendTables2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSendTables3() As String
            Get
                Return ResourceManager.GetString("txtSendTables3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSent() As String
            Get
                Return ResourceManager.GetString("txtSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtShowLog() As String
            Get
                Return ResourceManager.GetString("txtShowLog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtStatusReceived() As String
            Get
                Return ResourceManager.GetString("txtStatusReceived", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtStopWarningCaption() As String
            Get
                Return ResourceManager.GetString("txtStopWarningCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtStopWarningText() As String
            Get
                Return ResourceManager.GetString("txtStopWarningText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtTimeOut() As String
            Get
                Return ResourceManager.GetString("txtTimeOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtTimeOutGetClock() As String
            Get
                Return ResourceManager.GetString("txtTimeOutGetClock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtTimeoutWord() As String
            Get
                Return ResourceManager.GetString("txtTimeoutWord", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtWait() As String
            Get
                Return ResourceManager.GetString("txtWait", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtWaiting() As String
            Get
                Return ResourceManager.GetString("txtWaiting", resourceCulture)
            End Get
        End Property
    End Class

    Friend Class msgSendData
        Inherits Messages

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Public Sub New()
        End Sub

        Public Shared ReadOnly Property GetString(ByVal item As String) As String
            Get
                Return Messages.ResourceManager.GetString(item, resourceCulture)
            End Get
        End Property
    End Class

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class SysXsendData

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("JALLEVIO.CYLEBEX.CMSclient.SysXsendData", GetType(SysXsendData).Assembly)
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

        Friend Shared ReadOnly Property formCaption() As String
            Get
                Return ResourceManager.GetString("formCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property formCollectClCaption() As String
            Get
                Return ResourceManager.GetString("formCollectClCaption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoCapt() As String
            Get
                Return ResourceManager.GetString("prepareInfoCapt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoTxt1() As String
            Get
                Return ResourceManager.GetString("prepareInfoTxt1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoTxt2() As String
            Get
                Return ResourceManager.GetString("prepareInfoTxt2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoTxt3() As String
            Get
                Return ResourceManager.GetString("prepareInfoTxt3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoTxt4() As String
            Get
                Return ResourceManager.GetString("prepareInfoTxt4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prepareInfoTxt5() As String
            Get
                Return ResourceManager.GetString("prepareInfoTxt5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendCapt() As String
            Get
                Return ResourceManager.GetString("sendCapt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendTxt1() As String
            Get
                Return ResourceManager.GetString("sendTxt1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendTxt2() As String
            Get
                Return ResourceManager.GetString("sendTxt2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sendTxt3() As String
            Get
                Return ResourceManager.GetString("sendTxt3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startingFormCapt() As String
            Get
                Return ResourceManager.GetString("startingFormCapt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property startingFormTxt() As String
            Get
                Return ResourceManager.GetString("startingFormTxt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtAllClAreReceived() As String
            Get
                Return ResourceManager.GetString("txtAllClAreReceived", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtAllReportsAreReceived() As String
            Get
                Return ResourceManager.GetString("txtAllReportsAreReceived", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtClose() As String
            Get
                Return ResourceManager.GetString("txtClose", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSomeReportsNotReceived() As String
            Get
                Return ResourceManager.GetString("txtSomeReportsNotReceived", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtSomeTermNotReceived() As String
            Get
                Return ResourceManager.GetString("txtSomeTermNotReceived", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property txtWaitCMSreport() As String
            Get
                Return ResourceManager.GetString("txtWaitCMSreport", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
