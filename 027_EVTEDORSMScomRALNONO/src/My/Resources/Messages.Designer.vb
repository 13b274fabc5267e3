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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EVTEDOR.SMScom.RALNONO.Messages", GetType(Messages).Assembly)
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
        
        Friend Shared ReadOnly Property changeLanguageCapt() As String
            Get
                Return ResourceManager.GetString("changeLanguageCapt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property changeLanguageMsg() As String
            Get
                Return ResourceManager.GetString("changeLanguageMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HostNotFound() As String
            Get
                Return ResourceManager.GetString("HostNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property infoSMSlimitError() As String
            Get
                Return ResourceManager.GetString("infoSMSlimitError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Dialog_DeleteGroup_Caption() As String
            Get
                Return ResourceManager.GetString("msg_Dialog_DeleteGroup_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Dialog_DeleteGroup_Text() As String
            Get
                Return ResourceManager.GetString("msg_Dialog_DeleteGroup_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ErrorCaption() As String
            Get
                Return ResourceManager.GetString("msg_ErrorCaption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ErrorEmpEmptyText() As String
            Get
                Return ResourceManager.GetString("msg_ErrorEmpEmptyText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ErrorException() As String
            Get
                Return ResourceManager.GetString("msg_ErrorException", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ErrorIDExistText() As String
            Get
                Return ResourceManager.GetString("msg_ErrorIDExistText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ErrorSessionFailedText() As String
            Get
                Return ResourceManager.GetString("msg_ErrorSessionFailedText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_FailedToCloseByRemoting_Caption() As String
            Get
                Return ResourceManager.GetString("msg_FailedToCloseByRemoting_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_FailedToCloseByRemoting_Text() As String
            Get
                Return ResourceManager.GetString("msg_FailedToCloseByRemoting_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_GetIDArray_WrongArgumentException1() As String
            Get
                Return ResourceManager.GetString("msg_GetIDArray_WrongArgumentException1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_GetIDArray_WrongArgumentException2() As String
            Get
                Return ResourceManager.GetString("msg_GetIDArray_WrongArgumentException2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ManagerPhoneEmpty_Caption() As String
            Get
                Return ResourceManager.GetString("msg_ManagerPhoneEmpty_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_ManagerPhoneEmpty_Text() As String
            Get
                Return ResourceManager.GetString("msg_ManagerPhoneEmpty_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_NameExists() As String
            Get
                Return ResourceManager.GetString("msg_NameExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_NameExists_Caption() As String
            Get
                Return ResourceManager.GetString("msg_NameExists_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_RemoteCheckFailCaption() As String
            Get
                Return ResourceManager.GetString("msg_RemoteCheckFailCaption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_RemoteCheckFailText() As String
            Get
                Return ResourceManager.GetString("msg_RemoteCheckFailText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_SMSEmpty_Caption() As String
            Get
                Return ResourceManager.GetString("msg_SMSEmpty_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_SMSEmpty_Text() As String
            Get
                Return ResourceManager.GetString("msg_SMSEmpty_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_SMSsent() As String
            Get
                Return ResourceManager.GetString("msg_SMSsent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_SuccessCaption() As String
            Get
                Return ResourceManager.GetString("msg_SuccessCaption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_SuccessText() As String
            Get
                Return ResourceManager.GetString("msg_SuccessText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Warning30() As String
            Get
                Return ResourceManager.GetString("msg_Warning30", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Warning30Caption() As String
            Get
                Return ResourceManager.GetString("msg_Warning30Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Warning60() As String
            Get
                Return ResourceManager.GetString("msg_Warning60", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_Warning60Caption() As String
            Get
                Return ResourceManager.GetString("msg_Warning60Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_WrongDate() As String
            Get
                Return ResourceManager.GetString("msg_WrongDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_WrongDateCaption() As String
            Get
                Return ResourceManager.GetString("msg_WrongDateCaption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_WrongTime_Caption() As String
            Get
                Return ResourceManager.GetString("msg_WrongTime_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg_WrongTime_Text() As String
            Get
                Return ResourceManager.GetString("msg_WrongTime_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoCredit_Caption() As String
            Get
                Return ResourceManager.GetString("NoCredit_Caption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoCredit_Text() As String
            Get
                Return ResourceManager.GetString("NoCredit_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemObj_AbortedBySendEr() As String
            Get
                Return ResourceManager.GetString("RemObj_AbortedBySendEr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemObj_AbortedBySQLerror() As String
            Get
                Return ResourceManager.GetString("RemObj_AbortedBySQLerror", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemObjIsNotAlive() As String
            Get
                Return ResourceManager.GetString("RemObjIsNotAlive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property remObjVersion() As String
            Get
                Return ResourceManager.GetString("remObjVersion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemoteError() As String
            Get
                Return ResourceManager.GetString("RemoteError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScheduleValidationErLongPreriod() As String
            Get
                Return ResourceManager.GetString("ScheduleValidationErLongPreriod", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScheduleValidationErWrongFormat() As String
            Get
                Return ResourceManager.GetString("ScheduleValidationErWrongFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property schSMSlimitError() As String
            Get
                Return ResourceManager.GetString("schSMSlimitError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMSnotSentLogged() As String
            Get
                Return ResourceManager.GetString("SMSnotSentLogged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMSnotSentNotLogged() As String
            Get
                Return ResourceManager.GetString("SMSnotSentNotLogged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMSsendSaveError() As String
            Get
                Return ResourceManager.GetString("SMSsendSaveError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMSSentNotLogged() As String
            Get
                Return ResourceManager.GetString("SMSSentNotLogged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMSserverNotSet() As String
            Get
                Return ResourceManager.GetString("SMSserverNotSet", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
