/*
 * Reads and writes application-wide settings kept in the database: the database version,
 * salary-export manners, issue-filter limits, backup settings and a license key, plus a static
 * count of users for an application. Each instance owns one SqlConnection and a set of SqlCommand
 * objects for stored procedures. The private getters build each command on first use, cache it in
 * a field and bind it to the connection again on every later call. Each public method gets its
 * command, opens the shared connection, executes, and closes it in a finally block, so calls on
 * one instance must not overlap. The readers start from the settings type's defaults and overwrite
 * only the columns that are not NULL.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class AppData
	{
        /// <summary>
        /// Parameter names for the salary-export update; the same constant both declares a
        /// parameter and later looks it up by name, so the two stay in step.
        /// </summary>
        public const string HOURLY_PAY_PARAM = "@HOURLY_PAY";
        public const string AGREED_PAY_PARAM = "@AGREED_PAY";
        public const string FIXED_PAY_PARAM = "@FIXED_PAY";

        /// <summary>
        /// Parameter names for the issue-filter update, one per IssueFilterSettings property
        /// written in UpdateIssueFilterSettings.
        /// </summary>
        public const string CheckWorkTime_PARAM = "@CheckWorkTime";
        public const string LessThenPlanned_PARAM = "@LessThenPlanned";
        public const string MoreThenPlanned_PARAM = "@MoreThenPlanned";
        public const string CheckArrDep_PARAM = "@CheckArrDep";
        public const string EarlyArrival_PARAM = "@EarlyArrival";
        public const string LateArrival_PARAM = "@LateArrival";
        public const string EarlyDeparture_PARAM = "@EarlyDeparture";
        public const string LateDeparture_PARAM = "@LateDeparture";
        public const string CheckBreaks_PARAM = "@CheckBreaks";
        public const string ShorterBreak_PARAM = "@ShorterBreak";
        public const string LongerBreak_PARAM = "@LongerBreak";
        public const string OnlyOverFlexTime_PARAM = "@OnlyOverFlexTime";
        public const string OnlyNotApproved_PARAM = "@OnlyNotApproved";

        /// <summary>
        /// Backup parameter names; WillRunBackup is the only input of the backup select, the rest
        /// belong to the backup update.
        /// </summary>
        public const string AutoBackupEnabled_PARAM = "@AutoBackupEnabled";
        public const string BackupPath_PARAM = "@BackupPath";
        public const string BackupLastRun_PARAM = "@BackupLastRun";
        public const string BackupLastSuccessfulRun_PARAM = "@BackupLastSuccessfulRun";
        public const string BackupLastSuccessfulPath_PARAM = "@BackupLastSuccessfulPath";
        public const string WillRunBackup_PARAM = "@WillRunBackup";

        /// <summary>
        /// Parameter names for the license update procedure.
        /// </summary>
        public const string APP_ID_PARAM = "@app_ID";
        public const string LICENSE_KEY_PARAM = "@LicenseKey";

        /// <summary>
        /// One connection shared by every instance method; it is opened and closed around each call
        /// rather than held open between calls.
        /// </summary>
        private SqlConnection conn;
        /// <summary>
        /// Commands are created lazily, one per stored procedure, and kept for the life of the
        /// instance.
        /// </summary>
        private SqlCommand selectCommand, selectSalExpSettingCommand, selectIssueFilterSettingCommand, selectBackupSettingCommand;
        private SqlCommand updateSalExpSettingCommand, updateIssueFilterSettingCommand, updateBackupSettingCommand, updateLicenseCommand;

		public AppData()
		{
			// The connection string is read once here, so this instance keeps the value
			// Configuration held at construction.
			conn = new SqlConnection(Configuration.ConnectionString);            
		}

		#region private setters

        /// <summary>
        /// The first call creates the command and sets its type; later calls reuse the same object
        /// after passing it to DataAccessHelper.CleanCommandParameters. The connection is assigned
        /// on every call, so the returned command always runs on the connection passed in. All the
        /// getters below follow this pattern, adding their parameters only when the command is
        /// first built.
        /// </summary>
        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            if (selectCommand == null)
            {
                selectCommand = new SqlCommand("[GetDBVersion]");
                selectCommand.CommandType = CommandType.StoredProcedure;
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            selectCommand.Connection = conn;
            return selectCommand;
        }

        private SqlCommand getSelectSalExpSettingCommand(SqlConnection conn)
        {
            if (selectSalExpSettingCommand == null)
            {
                selectSalExpSettingCommand = new SqlCommand("[GetSalaryExportSettings]");
                selectSalExpSettingCommand.CommandType = CommandType.StoredProcedure;
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(selectSalExpSettingCommand);
            }

            selectSalExpSettingCommand.Connection = conn;
            return selectSalExpSettingCommand;
        }

        private SqlCommand getSelectIssueFilterSettingCommand(SqlConnection conn)
        {
            if (selectIssueFilterSettingCommand == null)
            {
                selectIssueFilterSettingCommand = new SqlCommand("[GetIssueFilterSettings]");
                selectIssueFilterSettingCommand.CommandType = CommandType.StoredProcedure;
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(selectIssueFilterSettingCommand);
            }

            selectIssueFilterSettingCommand.Connection = conn;
            return selectIssueFilterSettingCommand;
        }

        private SqlCommand getSelectBackupSettingCommand(SqlConnection conn)
        {
            if (selectBackupSettingCommand == null)
            {
                selectBackupSettingCommand = new SqlCommand("[GetBackupSettings]");
                selectBackupSettingCommand.CommandType = CommandType.StoredProcedure;
                // Declared as a bit input; GetBackupSettings assigns its value after this getter
                // returns.
                selectBackupSettingCommand.Parameters.Add(AppData.WillRunBackup_PARAM, SqlDbType.Bit, 1);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(selectBackupSettingCommand);
            }

            selectBackupSettingCommand.Connection = conn;
            return selectBackupSettingCommand;
        }
        
        private SqlCommand getUpdateSalExpSettingCommand(SqlConnection conn)
        {
            if (updateSalExpSettingCommand == null)
            {
                updateSalExpSettingCommand = new SqlCommand("[UpdateSalaryExportSettings]");
                updateSalExpSettingCommand.CommandType = CommandType.StoredProcedure;
                // Ints carry the SalaryExportManners values, which UpdateSalaryExportSettings
                // casts to int before sending.
                updateSalExpSettingCommand.Parameters.Add(HOURLY_PAY_PARAM, SqlDbType.Int, 4);
                updateSalExpSettingCommand.Parameters.Add(AGREED_PAY_PARAM, SqlDbType.Int, 4);
                updateSalExpSettingCommand.Parameters.Add(FIXED_PAY_PARAM, SqlDbType.Int, 4);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(updateSalExpSettingCommand);
            }

            updateSalExpSettingCommand.Connection = conn;
            return updateSalExpSettingCommand;
        }

        private SqlCommand getUpdateIssueFilterSettingCommand(SqlConnection conn)
        {
            if (updateIssueFilterSettingCommand == null)
            {
                updateIssueFilterSettingCommand = new SqlCommand("[UpdateIssueFilterSettings]");
                updateIssueFilterSettingCommand.CommandType = CommandType.StoredProcedure;
                // Thirteen parameters, set by name in UpdateIssueFilterSettings: each bit switch
                // is followed by the integer limits it governs, and two bit flags come last.
                updateIssueFilterSettingCommand.Parameters.Add(AppData.CheckWorkTime_PARAM, SqlDbType.Bit, 1);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.LessThenPlanned_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.MoreThenPlanned_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.CheckArrDep_PARAM, SqlDbType.Bit, 1);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.EarlyArrival_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.LateArrival_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.EarlyDeparture_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.LateDeparture_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.CheckBreaks_PARAM, SqlDbType.Bit, 1);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.ShorterBreak_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.LongerBreak_PARAM, SqlDbType.Int, 4);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.OnlyOverFlexTime_PARAM, SqlDbType.Bit, 1);
                updateIssueFilterSettingCommand.Parameters.Add(AppData.OnlyNotApproved_PARAM, SqlDbType.Bit, 1);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(updateIssueFilterSettingCommand);
            }

            updateIssueFilterSettingCommand.Connection = conn;
            return updateIssueFilterSettingCommand;
        }

        private SqlCommand getUpdateLicenseCommand(SqlConnection conn)
        {
            if (updateLicenseCommand == null)
            {
                updateLicenseCommand = new SqlCommand("[Sec_UpdateInstAppsLicense]");
                updateLicenseCommand.CommandType = CommandType.StoredProcedure;
                // The app ID is declared as NVarChar of 20 characters and the license key as
                // NVarChar of 1000.
                updateLicenseCommand.Parameters.Add(APP_ID_PARAM, SqlDbType.NVarChar, 20);
                updateLicenseCommand.Parameters.Add(LICENSE_KEY_PARAM, SqlDbType.NVarChar, 1000);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(updateLicenseCommand);
            }

            updateLicenseCommand.Connection = conn;
            return updateLicenseCommand;
        }

        private SqlCommand getUpdateBackupSettingCommand(SqlConnection conn)
        {
            if (updateBackupSettingCommand == null)
            {
                updateBackupSettingCommand = new SqlCommand("[UpdateBackupSettings]");
                updateBackupSettingCommand.CommandType = CommandType.StoredProcedure;
                updateBackupSettingCommand.Parameters.Add(AppData.AutoBackupEnabled_PARAM, SqlDbType.Bit, 1);
                updateBackupSettingCommand.Parameters.Add(AppData.BackupPath_PARAM, SqlDbType.NVarChar, 255);
                // DateTime parameters; UpdateBackupSettings sends NULL for DateTime.MinValue
                // instead of a date.
                updateBackupSettingCommand.Parameters.Add(AppData.BackupLastRun_PARAM, SqlDbType.DateTime, 8);
                updateBackupSettingCommand.Parameters.Add(AppData.BackupLastSuccessfulRun_PARAM, SqlDbType.DateTime, 8);
                updateBackupSettingCommand.Parameters.Add(AppData.BackupLastSuccessfulPath_PARAM, SqlDbType.NVarChar, 255);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(updateBackupSettingCommand);
            }

            updateBackupSettingCommand.Connection = conn;
            return updateBackupSettingCommand;
        }

        #endregion

        public Version GetDBVersion()
        {
            SqlCommand cmd = getSelectCommand(conn);
            string val = null;

            try
            {
                conn.Open();
                val = DataHelper.ToString(cmd.ExecuteScalar());
            }
            catch (SqlException e)
            {
                // pretend that is the first version if DB is empty
                if (e.Message.StartsWith("Could not find"))
                {
                    val = "1.0.0.0";
                }
                else
                {
                    // Any other SQL error reaches the caller after the finally block below has
                    // closed the connection.
                    throw e;
                }
            }
            finally
            {
                conn.Close();
            }

            try
            {
                return new Version(val);
            }
            catch 
            {
                return new Version("1.0.0.0");
            }
        }

        /// <summary>
        /// Static, so it uses its own connection built from the given string and not the instance
        /// connection or cached commands.
        /// </summary>
        public static int CountUsers(string appID, string connectionString)
        {
            SqlConnection conn = new SqlConnection(connectionString);
            // Counts joined rows of logins to access groups whose group belongs to the app, so a
            // login in two groups of the same app adds 2 to the total.
            SqlCommand cmd = new SqlCommand("SELECT Count(*) FROM SEC_LOGINS_ACCGROUPS AS a, SEC_ACCGROUPS AS b WHERE a.AccessGroup_ID = b.AccessGroup_ID and b.app_ID = @appID", conn);
            // A null appID is sent as an empty string, so the query compares app_ID with ''
            // instead of receiving a null parameter.
            cmd.Parameters.AddWithValue("@appID", appID ?? string.Empty);

            try
            {
                conn.Open();
                // COUNT(*) returns a SQL int, which unboxes directly to int.
                return (int)cmd.ExecuteScalar();
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Starts from SalaryExportSettings.GetDefault() and overrides each manner only when its
        /// column has a value; if no row comes back, the defaults are returned unchanged.
        /// </summary>
        public SalaryExportSettings GetSalaryExportSettings()
        {
            SalaryExportSettings result = SalaryExportSettings.GetDefault();
            SqlCommand cmd = getSelectSalExpSettingCommand(conn);

            try
            {
                conn.Open();
                // SingleRow tells the provider only one row is expected; only the first row is
                // read in any case.
                SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.Read())
                {
                    // Columns 0, 1 and 2 hold the hourly, agreed and fixed manners as ints; a
                    // value that matches no SalaryExportManners member still casts without error.
                    if (!reader.IsDBNull(0)) result.HourlyPayManner = (SalaryExportManners)reader.GetInt32(0);
                    if (!reader.IsDBNull(1)) result.AgreedPayManner = (SalaryExportManners)reader.GetInt32(1);
                    if (!reader.IsDBNull(2)) result.FixedPayManner = (SalaryExportManners)reader.GetInt32(2);
                }
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        public void UpdateSalaryExportSettings(SalaryExportSettings settings)
        {
            SqlCommand cmd = getUpdateSalExpSettingCommand(conn);

            try
            {
                conn.Open();
                // Enum values go out as their underlying ints, the reverse of the cast in
                // GetSalaryExportSettings.
                cmd.Parameters[AppData.HOURLY_PAY_PARAM].Value = (int)settings.HourlyPayManner;
                cmd.Parameters[AppData.AGREED_PAY_PARAM].Value = (int)settings.AgreedPayManner;
                cmd.Parameters[AppData.FIXED_PAY_PARAM].Value = (int)settings.FixedPayManner;
                cmd.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Builds the result from IssueFilterSettings.GetDefault() and overwrites each field only
        /// when its column is not NULL; with no row the defaults are returned.
        /// </summary>
        public IssueFilterSettings GetIssueFilterSettings()
        {
            IssueFilterSettings result = IssueFilterSettings.GetDefault();
            SqlCommand cmd = getSelectIssueFilterSettingCommand(conn);

            try
            {
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.Read())
                {
                    // Positions 0 to 12 must match the select procedure's column order; reading a
                    // column with the wrong type here throws.
                    if (!reader.IsDBNull(0)) result.CheckWorkTime = reader.GetBoolean(0);
                    if (!reader.IsDBNull(1)) result.LessThenPlanned = reader.GetInt32(1);
                    if (!reader.IsDBNull(2)) result.MoreThenPlanned = reader.GetInt32(2);
                    if (!reader.IsDBNull(3)) result.CheckArrDep = reader.GetBoolean(3);
                    if (!reader.IsDBNull(4)) result.EarlyArrival = reader.GetInt32(4);
                    if (!reader.IsDBNull(5)) result.LateArrival = reader.GetInt32(5);
                    if (!reader.IsDBNull(6)) result.EarlyDeparture = reader.GetInt32(6);
                    if (!reader.IsDBNull(7)) result.LateDeparture = reader.GetInt32(7);
                    if (!reader.IsDBNull(8)) result.CheckBreaks = reader.GetBoolean(8);
                    if (!reader.IsDBNull(9)) result.ShorterBreak = reader.GetInt32(9);
                    if (!reader.IsDBNull(10)) result.LongerBreak = reader.GetInt32(10);
                    if (!reader.IsDBNull(11)) result.OnlyOverFlexTime = reader.GetBoolean(11);
                    if (!reader.IsDBNull(12)) result.OnlyNotApproved = reader.GetBoolean(12);
                }
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        public void UpdateIssueFilterSettings(IssueFilterSettings settings)
        {
            SqlCommand cmd = getUpdateIssueFilterSettingCommand(conn);

            try
            {
                conn.Open();
                // Values are assigned by parameter name, so the order of these assignments does
                // not matter to the procedure.
                cmd.Parameters[AppData.CheckWorkTime_PARAM].Value = settings.CheckWorkTime;
                cmd.Parameters[AppData.LessThenPlanned_PARAM].Value = settings.LessThenPlanned;
                cmd.Parameters[AppData.MoreThenPlanned_PARAM].Value = settings.MoreThenPlanned;
                cmd.Parameters[AppData.CheckArrDep_PARAM].Value = settings.CheckArrDep;
                cmd.Parameters[AppData.EarlyArrival_PARAM].Value = settings.EarlyArrival;
                cmd.Parameters[AppData.LateArrival_PARAM].Value = settings.LateArrival;
                cmd.Parameters[AppData.EarlyDeparture_PARAM].Value = settings.EarlyDeparture;
                cmd.Parameters[AppData.LateDeparture_PARAM].Value = settings.LateDeparture;
                cmd.Parameters[AppData.CheckBreaks_PARAM].Value = settings.CheckBreaks;
                cmd.Parameters[AppData.ShorterBreak_PARAM].Value = settings.ShorterBreak;
                cmd.Parameters[AppData.LongerBreak_PARAM].Value = settings.LongerBreak;
                cmd.Parameters[AppData.OnlyOverFlexTime_PARAM].Value = settings.OnlyOverFlexTime;
                cmd.Parameters[AppData.OnlyNotApproved_PARAM].Value = settings.OnlyNotApproved;
                cmd.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Stores the license key for the given app ID through the license procedure on the shared
        /// connection.
        /// </summary>
        public void UpdateLicense(string appID, string licenseKey)
        {
            SqlCommand cmd = getUpdateLicenseCommand(conn);

            try
            {
                conn.Open();
                // Unlike UpdateBackupSettings, null arguments are assigned as they are, not
                // converted to DBNull.Value.
                cmd.Parameters[AppData.APP_ID_PARAM].Value = appID;
                cmd.Parameters[AppData.LICENSE_KEY_PARAM].Value = licenseKey;
                cmd.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// The flag is passed to the backup select procedure; the returned row is read over the
        /// defaults from BackupSettings.GetDefault(), NULL columns keeping their default values.
        /// </summary>
        public BackupSettings GetBackupSettings(bool willRunBackup)
        {
            BackupSettings result = BackupSettings.GetDefault();
            SqlCommand cmd = getSelectBackupSettingCommand(conn);
            // Set after the getter runs, so this value is in place when the command executes.
            cmd.Parameters[AppData.WillRunBackup_PARAM].Value = willRunBackup;

            try
            {
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.Read())
                {
                    if (!reader.IsDBNull(0)) result.AutoBackupEnabled = reader.GetBoolean(0);
                    if (!reader.IsDBNull(1)) result.BackupPath = reader.GetString(1);
                    if (!reader.IsDBNull(2)) result.BackupLastRun = reader.GetDateTime(2);
                    if (!reader.IsDBNull(3)) result.BackupLastSuccessfulRun = reader.GetDateTime(3);
                    if (!reader.IsDBNull(4)) result.BackupLastSuccessfulPath = reader.GetString(4);
                    // A sixth column, when present and not NULL, is read into Today.
                    if (!reader.IsDBNull(5)) result.Today = reader.GetDateTime(5);
                }
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        public void UpdateBackupSettings(BackupSettings settings)
        {
            SqlCommand cmd = getUpdateBackupSettingCommand(conn);

            try
            {
                conn.Open();
                cmd.Parameters[AppData.AutoBackupEnabled_PARAM].Value = settings.AutoBackupEnabled;
                // A null path is written as SQL NULL through DBNull.Value, since the null
                // reference itself is not sent as NULL.
                cmd.Parameters[AppData.BackupPath_PARAM].Value = (settings.BackupPath == null) ? (object)DBNull.Value : (object)settings.BackupPath;
                // DateTime.MinValue stands for no run and is written as NULL; for example, a
                // settings object never given a BackupLastRun sends NULL, while any later date is
                // sent as is. This also keeps 0001-01-01 out of a SQL datetime, whose range starts
                // in 1753.
                cmd.Parameters[AppData.BackupLastRun_PARAM].Value = settings.BackupLastRun > DateTime.MinValue ? (object)settings.BackupLastRun : DBNull.Value;
                cmd.Parameters[AppData.BackupLastSuccessfulRun_PARAM].Value = settings.BackupLastSuccessfulRun > DateTime.MinValue ? (object)settings.BackupLastSuccessfulRun : DBNull.Value;
                cmd.Parameters[AppData.BackupLastSuccessfulPath_PARAM].Value = (settings.BackupLastSuccessfulPath == null) ? (object)DBNull.Value : (object)settings.BackupLastSuccessfulPath;
                cmd.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }
	}
}
