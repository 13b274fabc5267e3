namespace JALLEVIO.CRegWeb.Remoting.Common.My
{

    [global::Microsoft.VisualBasic.HideModuleName(), global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal static class MySettingsProperty
    {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::JALLEVIO.CRegWeb.Remoting.Common.My.MySettings Settings
        {
            get
            {
                return global::JALLEVIO.CRegWeb.Remoting.Common.My.MySettings.Default;
            }
        }
    }
}
