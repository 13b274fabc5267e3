/*
 * Holds per-user application settings in plain fields exposed through get/set properties. Values
 * can be reset to built-in defaults, overlaid with values read from the user store behind
 * RegSettings.User under the "Options" section, and written back to that store. Booleans and
 * integers travel as their ToString text and are parsed back on load, while strings are stored as
 * they are. Loading needs the defaults in place first, because each current field value serves as
 * the fallback when a key is absent.
 */
using System.IO;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// Aplikacne nastavenia
    /// </summary>
    public class AppOptions
    {
        #region Konstanty
        /// <summary>
        /// Default text for autoProlongedMsg; SaveCurrentValues also compares against it to decide
        /// whether the key is deleted rather than written.
        /// </summary>
        public const string DEF_PROLONGED_MSG = "Prolonged by [X] days for public holidays";
        #endregion

        #region Nastavenia
        //Sekcia Options
        private bool fullNormalTime;
        private bool showUnpaidAbsence;
        private int cmsListenerPort;
        private int terminalTimeout;
        private int terminalStatusUpdateInterval;
        /// <summary>
        /// Null means no language code is chosen; it is the default, and SaveCurrentValues turns it
        /// into a deleted key instead of a stored value.
        /// </summary>
        private string languageCode;
        private bool showFormerEmployees;
        private bool showOnlyAccessibleDeps;
        private bool warnOnHolInVacation;
        private string autoProlongedMsg;
        private bool useDetailedDepSearch;
        private bool keepCurrentNodeExpanded;
        private bool lockColumnWidth;
        private bool enableLogging;
        private string logFilePath;
        private bool taskSimulation;
        private bool basicAgreementWeekCalcRule;
        private string convertToCurrency;
        private int defaultBreakLengthMin;
        #endregion

        #region Konstruktory
        /// <summary>
        /// With false, every field keeps its language default (false, 0 or null) until
        /// LoadDefaultValues or LoadSavedValues is called explicitly.
        /// </summary>
        public AppOptions(bool loadValues)
        {
            if (loadValues)
            {
                // Must run before LoadSavedValues, since each fallback passed to LoadSetting is
                // the field's current value; loading alone would fall back to "False", "0" or
                // null.
                LoadDefaultValues();
                LoadSavedValues();
            }
        }
        #endregion

        #region Properties
        public bool FullNormalTime { get { return fullNormalTime; } set { fullNormalTime = value; } }
        public bool ShowUnpaidAbsence { get { return showUnpaidAbsence; } set { showUnpaidAbsence = value; } }
        public int CMSListenerPort { get { return cmsListenerPort; } set { cmsListenerPort = value; } }
        public int TerminalTimeout { get { return terminalTimeout; } set { terminalTimeout = value; } }
        public int TerminalStatusUpdateInterval { get { return terminalStatusUpdateInterval; } set { terminalStatusUpdateInterval = value; } }
        public string LanguageCode { get { return languageCode; } set { languageCode = value; } }
        public bool ShowFormerEmployees { get { return showFormerEmployees; } set { showFormerEmployees = value; } }
        public bool ShowOnlyAccessibleDeps { get { return showOnlyAccessibleDeps; } set { showOnlyAccessibleDeps = value; } }
        public bool WarnOnHolInVacation { get { return warnOnHolInVacation; } set { warnOnHolInVacation = value; } }
        public string AutoProlongedMsg { get { return autoProlongedMsg; } set { autoProlongedMsg = value; } }
        public bool UseDetailedDepSearch { get { return useDetailedDepSearch; } set { useDetailedDepSearch = value; } }
        public bool KeepCurrentNodeExpanded { get { return keepCurrentNodeExpanded; } set { keepCurrentNodeExpanded = value; } }
        public bool LockColumnWidth { get { return lockColumnWidth; } set { lockColumnWidth = value; } }
        public bool EnableLogging { get { return enableLogging; } set { enableLogging = value; } }
        public string LogFilePath { get { return logFilePath; } set { logFilePath = value; } }
        public bool TaskSimulation { get { return taskSimulation; } set { taskSimulation = value; } }
        public bool BasicAgreementWeekCalcRule { get { return basicAgreementWeekCalcRule; } set { basicAgreementWeekCalcRule = value; } }
        public string ConvertToCurrency { get { return convertToCurrency; } set { convertToCurrency = value; } }
        public int DefaultBreakLengthMin { get { return defaultBreakLengthMin; } set { defaultBreakLengthMin = value; } }
        #endregion



        #region Funkcie
        /// <summary>
        /// Nastavi vsetky promenne na podla default hodnot
        /// </summary>
        public void LoadDefaultValues()
        {
            // Resets every field, including logFilePath, which LoadSavedValues does not read, so
            // this method is the only source of its value here.
            fullNormalTime = false;
            showUnpaidAbsence = true;
            cmsListenerPort = 1237;
            terminalTimeout = 60;
            terminalStatusUpdateInterval = 20;
            // Left null so that a missing saved key also loads as null, meaning no language code
            // is chosen.
            languageCode = null;
            showFormerEmployees = false;
            showOnlyAccessibleDeps = true;
            warnOnHolInVacation = true;
            autoProlongedMsg = DEF_PROLONGED_MSG;
            useDetailedDepSearch = true;
            keepCurrentNodeExpanded = false;
            lockColumnWidth = false;
            enableLogging = true;
            // Built at run time from the directory returned by CommonFunctions.GetTempDir, so the
            // default path varies with the machine and cannot be a constant.
            logFilePath = Path.Combine(global::JALLEVIO.BRARALIX.Common.CommonFunctions.GetTempDir(), "qltime.log");
            taskSimulation = false;
            basicAgreementWeekCalcRule = true;
            convertToCurrency = null;
            defaultBreakLengthMin = 30;
        }
        /// <summary>
        /// Nastavi vsetky promenne na ulozene hodnoty v registroch
        /// </summary>
        public void LoadSavedValues()
        {
            // Each line reads the key as text with the field's current value as fallback, then
            // parses it; for example, a missing key with the default false yields "False", which
            // parses back to false. Stored text that bool.Parse or int.Parse cannot read throws
            // and stops the method, leaving the later fields unchanged.
            fullNormalTime = bool.Parse((string)RegSettings.User.LoadSetting("Options", "FullNormalTime", fullNormalTime.ToString()));
            showUnpaidAbsence = bool.Parse((string)RegSettings.User.LoadSetting("Options", "ShowUnpaidAbsence", showUnpaidAbsence.ToString()));
            // int.Parse accepts only a whole number, so an empty or non-numeric stored value
            // throws a FormatException here.
            cmsListenerPort = int.Parse((string)RegSettings.User.LoadSetting("Options", "CMSListenerPort", cmsListenerPort.ToString()));
            terminalTimeout = int.Parse((string)RegSettings.User.LoadSetting("Options", "TerminalTimeout", terminalTimeout.ToString()));
            terminalStatusUpdateInterval = int.Parse((string)RegSettings.User.LoadSetting("Options", "TerminalStatusUpdateInterval", terminalStatusUpdateInterval.ToString()));
            // String settings skip parsing; a missing key returns the fallback, which after
            // LoadDefaultValues is null.
            languageCode = (string)RegSettings.User.LoadSetting("Options", "LanguageCode", languageCode);
            showFormerEmployees = bool.Parse((string)RegSettings.User.LoadSetting("Options", "ShowFormerEmployees", showFormerEmployees.ToString()));
            showOnlyAccessibleDeps = bool.Parse((string)RegSettings.User.LoadSetting("Options", "ShowOnlyAccessibleDeps", showOnlyAccessibleDeps.ToString()));
            warnOnHolInVacation = bool.Parse((string)RegSettings.User.LoadSetting("Options", "WarnOnHolInVacation", warnOnHolInVacation.ToString()));
            autoProlongedMsg = (string)RegSettings.User.LoadSetting("Options", "AutoProlongedMsg", autoProlongedMsg);
            useDetailedDepSearch = bool.Parse((string)RegSettings.User.LoadSetting("Options", "UseDetailedDepSearch", useDetailedDepSearch.ToString()));
            keepCurrentNodeExpanded = bool.Parse((string)RegSettings.User.LoadSetting("Options", "KeepCurrentNodeExpanded", keepCurrentNodeExpanded.ToString()));
            lockColumnWidth = bool.Parse((string)RegSettings.User.LoadSetting("Options", "LockColumnWidth", lockColumnWidth.ToString()));
            enableLogging = bool.Parse((string)RegSettings.User.LoadSetting("Options", "EnableLogging", enableLogging.ToString()));
            taskSimulation = bool.Parse((string)RegSettings.User.LoadSetting("Options", "TaskSimulation", taskSimulation.ToString()));
            basicAgreementWeekCalcRule = bool.Parse((string)RegSettings.User.LoadSetting("Options", "BasicAgreementWeekCalcRule", basicAgreementWeekCalcRule.ToString()));
            convertToCurrency = (string)RegSettings.User.LoadSetting("Options", "ConvertToCurrency", convertToCurrency);
            // The key is "DefaultBreakLength" while the field name ends in Min; SaveCurrentValues
            // writes the same key, and the two names must stay in step.
            defaultBreakLengthMin = int.Parse((string)RegSettings.User.LoadSetting("Options", "DefaultBreakLength", defaultBreakLengthMin.ToString()));
        }
        /// <summary>
        /// Ulozi vsetky promenne do registrov
        /// </summary>
        public void SaveCurrentValues()
        {
            // Writes "True"/"False" and decimal text, the same forms LoadSavedValues parses.
            RegSettings.User.SaveSetting("Options", "FullNormalTime", fullNormalTime.ToString());
            RegSettings.User.SaveSetting("Options", "ShowUnpaidAbsence", showUnpaidAbsence.ToString());
            RegSettings.User.SaveSetting("Options", "CMSListenerPort", cmsListenerPort.ToString());
            RegSettings.User.SaveSetting("Options", "TerminalTimeout", terminalTimeout.ToString());
            RegSettings.User.SaveSetting("Options", "TerminalStatusUpdateInterval", terminalStatusUpdateInterval.ToString());
            // A null code deletes the key instead of writing it, so the next load gets the
            // fallback, which is null after LoadDefaultValues.
            if (languageCode == null)
                RegSettings.User.DeleteSetting("Options", "LanguageCode");
            else
                RegSettings.User.SaveSetting("Options", "LanguageCode", languageCode);
            RegSettings.User.SaveSetting("Options", "ShowFormerEmployees", showFormerEmployees.ToString());
            RegSettings.User.SaveSetting("Options", "ShowOnlyAccessibleDeps", showOnlyAccessibleDeps.ToString());
            RegSettings.User.SaveSetting("Options", "WarnOnHolInVacation", warnOnHolInVacation.ToString());
            // A message equal to the default is not stored; with the key gone, a later load falls
            // back to whatever DEF_PROLONGED_MSG holds at that time, while a customized message is
            // stored and kept.
            if (autoProlongedMsg == DEF_PROLONGED_MSG)
                RegSettings.User.DeleteSetting("Options", "AutoProlongedMsg");
            else
                RegSettings.User.SaveSetting("Options", "AutoProlongedMsg", autoProlongedMsg);
            RegSettings.User.SaveSetting("Options", "UseDetailedDepSearch", useDetailedDepSearch.ToString());
            // Reuses the single-setting save methods, so each of these two keys is written by one
            // piece of code whether saved alone or with everything else.
            SaveKeepCurrentNodeExpanded();
            SaveLockColumnWidth();
            RegSettings.User.SaveSetting("Options", "EnableLogging", enableLogging.ToString());
            RegSettings.User.SaveSetting("Options", "TaskSimulation", taskSimulation.ToString());
            RegSettings.User.SaveSetting("Options", "BasicAgreementWeekCalcRule", basicAgreementWeekCalcRule.ToString());
            // Same delete-on-null rule as languageCode, so "no conversion currency" is stored as a
            // missing key.
            if (convertToCurrency == null)
                RegSettings.User.DeleteSetting("Options", "ConvertToCurrency");
            else
                RegSettings.User.SaveSetting("Options", "ConvertToCurrency", convertToCurrency);
            // Uses the "DefaultBreakLength" key that LoadSavedValues reads.
            RegSettings.User.SaveSetting("Options", "DefaultBreakLength", defaultBreakLengthMin.ToString());
        }
        /// <summary>
        /// Writes only this one key, so it can be saved on its own without writing any other
        /// option.
        /// </summary>
        public void SaveKeepCurrentNodeExpanded()
        {
            RegSettings.User.SaveSetting("Options", "KeepCurrentNodeExpanded", keepCurrentNodeExpanded.ToString());
        }
        /// <summary>
        /// Writes only the LockColumnWidth key and leaves the other stored options untouched.
        /// </summary>
        public void SaveLockColumnWidth()
        {
            RegSettings.User.SaveSetting("Options", "LockColumnWidth", lockColumnWidth.ToString());
        }
        #endregion
    }
}
