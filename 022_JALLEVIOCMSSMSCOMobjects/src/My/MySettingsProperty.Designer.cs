namespace JALLEVIO.CMS_SMS_COMobjects.My {
    
    
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed partial class MySettingsProperty {
        
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::JALLEVIO.CMS_SMS_COMobjects.My.MySettings Settings {
            get {
                return global::JALLEVIO.CMS_SMS_COMobjects.My.MySettings.Default;
            }
        }
    }
}
