/*
 * Holds backup settings: whether automatic backup is on, the backup path, the times of the last
 * run and the last successful run, the last successful path, and a current-day value. GetDefault
 * creates an instance and calls LoadDefaultValues, which resets all six fields: off, null paths,
 * DateTime.MinValue run times, and Today from DateTime.Now.
 */
using System;

namespace JALLEVIO.BRARALIX.Common
{
    #region class definition
    public class BackupSettings
    {
        #region properties
        //  autoBackupEnabled //false
        private bool autoBackupEnabled;
        public bool AutoBackupEnabled
        {
            get { return autoBackupEnabled; }
            set { autoBackupEnabled = value; }
        }

        //  backupPath //null
        private string backupPath;
        public string BackupPath
        {
            get { return backupPath; }
            set { backupPath = value; }
        }

        //  backupLastRun //new DateTime
        private DateTime backupLastRun;
        public DateTime BackupLastRun
        {
            get { return backupLastRun; }
            set { backupLastRun = value; }
        }

        //  backupLastSuccessfulRun //new DateTime
        private DateTime backupLastSuccessfulRun;
        public DateTime BackupLastSuccessfulRun
        {
            get { return backupLastSuccessfulRun; }
            set { backupLastSuccessfulRun = value; }
        }

        //  backupLastSuccessfulPath //null
        private string backupLastSuccessfulPath;
        public string BackupLastSuccessfulPath
        {
            get { return backupLastSuccessfulPath; }
            set { backupLastSuccessfulPath = value; }
        }

        //  today
        private DateTime today;
        public DateTime Today
        {
            get { return today; }
            set { today = value; }
        }
        #endregion

        #region methods
        public void LoadDefaultValues()
        {
            autoBackupEnabled = false;
            backupPath = null;
            // MinValue is the earliest DateTime, so any real run time compares as later than this
            // default.
            backupLastRun = DateTime.MinValue;
            backupLastSuccessfulRun = DateTime.MinValue;
            backupLastSuccessfulPath = null;
            // Local time taken once, when defaults load; this class never refreshes it afterwards.
            today = DateTime.Now;
        }
        #endregion

        #region static methods
        public static BackupSettings GetDefault()
        {
            BackupSettings defaultBackupSettings = new BackupSettings();
            // A bare new instance already has false, null and MinValue in every field, so the only
            // real change here is that Today becomes the current time.
            defaultBackupSettings.LoadDefaultValues();
            return defaultBackupSettings;
        }
        #endregion
    }
    #endregion
}
