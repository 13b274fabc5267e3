/*
 * Exposes one COM entry point that opens SMS windows chosen by a numeric mode. ShowForm first
 * loads the user's language from the settings file under AppData\CMS\, which also sets the
 * thread's UI culture. It then rebuilds the connection string into server/database/user
 * id/password form and wraps it in a clsDataControl carrying the user and language. Modes 1 to 3
 * go through the private overload, which checks the licence first; mode 4 opens the container form
 * directly.
 */
using System;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Channels.Http;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using EVTEDOR.SMScom.RALNONO;
using static EVTEDOR.SMScom.Common.SMS;
using JALLEVIO.Security.Cryptography;
using JALLEVIO.ActivationForms;

namespace JALLEVIO.CMS_SMS_COMobjects
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("ae815f3e-811d-46b8-887b-7f6820191d64")]
    [ComClass(SMS.ClassId, SMS.InterfaceId, SMS.EventsId)]
    public class SMS : SMS._SMS
    {
        #region COM GUIDs
        public const string ClassId = "ae815f3e-811d-46b8-887b-7f6820191d64";
        public const string InterfaceId = "dea3814d-287c-48bc-9811-df804629f7da";
        public const string EventsId = "8b315c42-f5ed-464d-9cdd-45daa63405b2";
        #endregion
        private string UserConfigFile;
        private HttpClientChannel remoteChnl;
        /// <summary>
        /// These are the numeric Mode values ShowForm accepts from COM callers; any other value
        /// opens nothing.
        /// </summary>
        private const int INFO = 1;
        private const int SCHED = 2;
        private const int GROUPS = 3;
        private const int ALL = 4;
        private const int KEY = 9489;

        public SMS()
        {
            UserConfigFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\CMS\\";
        }
        /// <summary>
        /// Cuts from the first "Provider" (any case) through the next semicolon: "Provider=P;Data
        /// Source=S" becomes "Data Source=S".
        /// </summary>
        private string TruncateConStr(string oldConStr)
        {
            int start = oldConStr.IndexOf("Provider", StringComparison.OrdinalIgnoreCase);
            int end = oldConStr.IndexOf(";", start) + 1;
            return oldConStr.Remove(start, end - start);
        }

        #region SMS
        public void ShowForm(string conStr, int UserID, int Mode)
        {
            try
            {
                string configFile = UserConfigFile + EVTEDOR.SMScom.Common.SMS.Consts.settingFile;
                string selectedLang = SetSelectedLanguage(configFile);
                conStr = ClearConnStr(conStr);
                EVTEDOR.SMScom.BRARALIX.DBActions.clsDataControl DC = new EVTEDOR.SMScom.BRARALIX.DBActions.clsDataControl(conStr);
                DC.ManagerID = UserID;
                DC.SelectedLanguage = selectedLang;
                DC.ManagerID = UserID;
                switch (Mode)
                {
                    case INFO:
                    case SCHED:
                        // Maps the COM constants 1 and 2 onto SMS_Mode INFO and SCHEDULE so both
                        // share one call to the private ShowForm.
                        SMS_Mode smsMode = default(SMS_Mode);
                        if (Mode == INFO) smsMode = SMS_Mode.INFO;
                        if (Mode == SCHED) smsMode = SMS_Mode.SCHEDULE;
                        ShowForm(DC, smsMode);
                        break;
                    case GROUPS:
                        ShowForm(DC, SMS_Mode.GROUPS);
                        break;
                    case ALL:
                        // Mode 4 opens frmContainer without passing through the private ShowForm,
                        // so CheckLicense is not called on this path.
                        frmContainer mng = new frmContainer(DC);
                        mng.ShowDialog();
                        break;
                }
            }
            catch (Exception ex)
            {
                // The trace is written unencrypted to tempValues\sms_stackTrace.txt, replacing any
                // earlier trace, while the user sees only a short message pointing at the file.
                StoteToTempFile(ex.Message + Environment.NewLine + Environment.NewLine + "Stack trace:" + Environment.NewLine + ex.StackTrace, "sms_stackTrace", false);
                Interaction.MsgBox("SMS function error. Check log file.", MsgBoxStyle.Critical, "Failed to start SMS application");
            }
        }

        private void ShowForm(EVTEDOR.SMScom.BRARALIX.DBActions.clsDataControl DC, SMS_Mode Mode)
        {
            // Nothing is shown when no licence is held and the user does not confirm the licence
            // dialog.
            if (!CheckLicense(DC)) return;

            switch (Mode)
            {
                case SMS_Mode.INFO:
                case SMS_Mode.SCHEDULE:
                    frmEmployeesPool defaultView = new frmEmployeesPool(DC);
                    // The cast works by numeric value, so SMSFormMode must use the same numbers as
                    // SMS_Mode for INFO and SCHEDULE.
                    defaultView.SwitchView((SMSFormMode)Mode);
                    defaultView.ShowDialog();
                    break;
                case SMS_Mode.GROUPS:
                    frmManageVG managerUI = new frmManageVG(DC);
                    managerUI.ShowDialog();
                    break;
            }
        }

        /// <summary>
        /// A non-empty SMSLicense passes at once; otherwise frmCheck is shown, and only
        /// DialogResult.OK counts as licensed, so cancelling or closing the dialog yields false.
        /// </summary>
        private bool CheckLicense(EVTEDOR.SMScom.BRARALIX.DBActions.clsDataControl DC)
        {
            if (DC.SMSLicense != null && DC.SMSLicense.Length > 0) return true;
            frmCheck licenseCheck = new frmCheck(DC);
            DialogResult res = licenseCheck.ShowDialog();
            if (res == DialogResult.OK) return true;
            return false;
        }

        private string ClearConnStr(string InputString)
        {
            // Copies four values under new keywords: Data Source=S;Initial Catalog=D;user
            // id=U;password=W becomes server=S;database=D;user id=U;password=W, and every other
            // key, Provider included, is dropped.
            System.Data.Common.DbConnectionStringBuilder source = new System.Data.Common.DbConnectionStringBuilder { ConnectionString = InputString };
            System.Data.Common.DbConnectionStringBuilder target = new System.Data.Common.DbConnectionStringBuilder();
            target.Add("server", source["Data Source"]);
            target.Add("database", source["Initial Catalog"]);
            target.Add("user id", source["user id"]);
            target.Add("password", source["password"]);
            return target.ToString();
        }

        private void LogConnstr(string conStr, string actionName)
        {
            StoteToTempFile(conStr, actionName, true);
        }

        /// <summary>
        /// Each call replaces tempValues\&lt;actionName&gt;.txt under the user folder, creating the
        /// folder first. With encrypt set, the text is encoded by TwoWayCoding with KEY. All errors
        /// are swallowed, so writing the file never interrupts the caller.
        /// </summary>
        private void StoteToTempFile(string text, string actionName, bool encrypt)
        {
            try
            {
                string tempDir = UserConfigFile + "tempValues";
                if (!Directory.Exists(tempDir)) Directory.CreateDirectory(tempDir);
                tempDir += "\\" + actionName + ".txt";
                if (File.Exists(tempDir)) File.Delete(tempDir);
                TextWriter wrt = new StreamWriter(tempDir);
                if (encrypt)
                {
                    wrt.Write(TwoWayCoding.Encode(text, KEY));
                }
                else
                {
                    wrt.Write(text);
                }
                wrt.Close();
            }
            catch (Exception)
            {
            }
        }

        private string SetSelectedLanguage(string configFile)
        {
            string selectedLang = "";
            try
            {
                // With no path given, the current directory plus a trailing backslash is used, so
                // the folder computed next is the current directory itself.
                if (string.IsNullOrEmpty(configFile))
                {
                    configFile = Directory.GetCurrentDirectory() + "\\";
                }
                // The folder is everything before the last backslash, e.g. ...\CMS\name yields
                // ...\CMS, and it is created if absent.
                string userFileDir = configFile.Substring(0, configFile.LastIndexOf("\\"));
                try
                {
                    if (!Directory.Exists(userFileDir)) Directory.CreateDirectory(userFileDir);
                }
                catch (Exception ex)
                {
                    throw ex;
                }

                // The loaded array is kept in the static SettingsValues, and its first element
                // holds the language name.
                SettingsValues.userConfigFile = configFile;
                SettingsValues.userSettings = EVTEDOR.SMScom.RALNONO.Settings.LoadConfigs(configFile, SettingsValues.userSettingsCaptions);
                if (((object[])SettingsValues.userSettings)[0] != null)
                {
                    try
                    {
                        selectedLang = Convert.ToString(((object[])SettingsValues.userSettings)[0]);
                        // An unknown culture name throws here and is reported in an information
                        // box; selectedLang already holds the name and is still returned.
                        Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(selectedLang);
                    }
                    catch (Exception ex)
                    {
                        Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.Information, ".Net / SMS function / SetUICulture");
                    }
                }
                else
                {
                    // Cand valoarea nu exista sau este invalida, setam implicit limba curenta
                    try
                    {
                        // The culture's name, e.g. "en-US", becomes the returned value; any error
                        // in this fallback is ignored.
                        selectedLang = Thread.CurrentThread.CurrentCulture.ToString();
                        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.Critical, ".Net / SMS function / Set selected language");
            }
            // An empty string comes back when loading the settings failed before a language was
            // chosen.
            return selectedLang;
        }
        #endregion

        [ComVisible(true)]
        [Guid("dea3814d-287c-48bc-9811-df804629f7da")]
        public interface _SMS
        {
            [DispId(1)]
            void ShowForm(string conStr, int UserID, int Mode);
        }
    }
}
