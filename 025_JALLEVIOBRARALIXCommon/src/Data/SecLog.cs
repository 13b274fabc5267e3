/*
 * Builds security log rows in memory. Every row gets the application ID, user name, computer name
 * and IP that the constructor captures, plus the object, action type, description and time passed
 * to AddNewRow. Every column except DateTime is non-null, so AddNewRow fills each of the others,
 * putting an empty string in IP when no address is known.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// Table definition and handling for table SEC_LOGS
    /// </summary>
    [DesignerCategory("Code")]
    public class SecLog : DataTable
    {
        // table name and field names
        public const string TABLE_NAME = "SEC_LOGS";
        public const string EVENT_ID_FIELD = "Event_ID";
        public const string APP_ID_FIELD = "app_ID";
        public const string LOGIN_ID_FIELD = "Login_ID";
        public const string TYPE_FIELD = "Type";
        public const string MODULE_FIELD = "Module";
        public const string COMPUTER_FIELD = "Computer";
        public const string IP_FIELD = "IP";
        public const string DESCRIPTION_FIELD = "Description";
        public const string DATETIME_FIELD = "DateTime";

        // app ID
        private string appID;

        // current user name
        private string userName;

        // current machine name
        private string computerName;

        // current machine IP
        private string computerIP;

        public SecLog() : base()
        {
            BuildTable();
            // These values are read once here and reused for every row this instance adds.
            appID = "QLTIME";
            userName = Configuration.UserName;
            computerName = CommonFunctions.GetComputerName();
            computerIP = CommonFunctions.GetComputerIPString(true);
        }

        // BuildTable()
        // build the SEC_LOGS tables columns
        // =================================
        private void BuildTable()
        {
            // table name
            TableName = TABLE_NAME;

            // columns
            DataColumn col;

            col = this.Columns.Add(EVENT_ID_FIELD, typeof(Int32));
            col.AllowDBNull = false; // cannot be NULL
            col.AutoIncrement = true;
            col.AutoIncrementSeed = 1;
            // Event_ID is generated from 1 upward, so AddNewRow never sets it.
            PrimaryKey = new DataColumn[] { col };

            col = this.Columns.Add(APP_ID_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            col = this.Columns.Add(LOGIN_ID_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            // AddNewRow stores the lower-cased name of the LogActionType value.
            col = this.Columns.Add(TYPE_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            // AddNewRow stores the lower-cased object name, followed by ": " and the ID: Employee
            // with ID 12 gives employee: 12, while an ID of "0" gives just employee.
            col = this.Columns.Add(MODULE_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            col = this.Columns.Add(COMPUTER_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            // AddNewRow stores an empty string when no IP is known, because null is not allowed in
            // this column.
            col = this.Columns.Add(IP_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            col = this.Columns.Add(DESCRIPTION_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            Columns.Add(DATETIME_FIELD, typeof(DateTime));
        }

        // AddNewRow()
        // Add a log record
        // ===============
        public void AddNewRow(string objectName, string objectID, LogActionType actionType, string actions, DateTime logTime)
        {
            // Add new row
            DataRow row = this.NewRow();

            // AppID
            row[APP_ID_FIELD] = appID;

            // LoginID
            row[LOGIN_ID_FIELD] = userName;

            // Type
            row[TYPE_FIELD] = actionType.ToString().ToLower();

            // Module
            if (objectID != "0")
                row[MODULE_FIELD] = string.Format("{0}: {1}", objectName.ToLower(), objectID);
            else
                row[MODULE_FIELD] = objectName.ToLower();

            // Computer
            row[COMPUTER_FIELD] = computerName;

            // IP
            if (computerIP != null && computerIP.Length > 0)
            {
                // IP text longer than 50 characters is cut to its first 50.
                if (computerIP.Length > 50)
                    row[IP_FIELD] = computerIP.Substring(0, 50);
                else
                    row[IP_FIELD] = computerIP;
            }
            else
                row[IP_FIELD] = string.Empty;

            // Description
            row[DESCRIPTION_FIELD] = actions;

            // DateTime
            row[DATETIME_FIELD] = logTime;

            Rows.Add(row);
        }
    }
}
