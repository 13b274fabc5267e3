/*
 * Holds the table names, SQL parameter names, parameter positions and column names shared by the
 * code that reads and writes the database. Within each table group the PARAMINDEX values count up
 * from 0 and end with a LICENSEID slot. That slot's name is the single shared @LicenseID rather
 * than a per-table constant. Parameter names such as @EmployeeId and @FromTime repeat across
 * groups, so a name alone does not say which table it belongs to.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public sealed class DB_Consts_Creg
    {

        /// <summary>
        /// Clockings and Configurations have no DBTableType number; the other eight names are the
        /// ones SharedFunctions.CreateTableNameArray places at positions 0 to 7.
        /// </summary>
        public const string TABLENAME_CLOCKINGS = "Clockings";
        public const string TABLENAME_CONFIGURATIONS = "Configurations";
        public const string TABLENAME_DEPARTMENTS = "Departments";
        public const string TABLENAME_EMPLOYEES = "Employees";
        public const string TABLENAME_MESSAGES = "Messages";
        public const string TABLENAME_SCHEDULEDBREAKS = "ScheduledBreaks";
        public const string TABLENAME_SCHEDULES = "Schedules";
        public const string TABLENAME_TIMEBANKS = "TimeBanks";
        public const string TABLENAME_CONTACTS = "ContactDetails";
        
        /// <summary>
        /// The stored table name differs from the constant's name, so look for QlTasks rather than
        /// Tasks in the database.
        /// </summary>
        public const string TABLENAME_TASKS = "QlTasks";
        
        /// <summary>
        /// Serves as the name for every group's LICENSEID position, since no group defines its own
        /// licence parameter name.
        /// </summary>
        public const string PARAMNAME_LICENSEID = "@LicenseID";

        public const int PARAMINDEX_DEPARTMENTS_INNERID = 0;
        public const int PARAMINDEX_DEPARTMENTS_NAME = 1;
        public const int PARAMINDEX_DEPARTMENTS_LICENSEID = 2;

        public const string PARAMNAME_DEPARTMENTS_INNERID = "@InnerId";
        public const string PARAMNAME_DEPARTMENTS_NAME = "@Name";

        public const int PARAMINDEX_EMPLOYEES_INNERID = 0;
        public const int PARAMINDEX_EMPLOYEES_FIRSTNAME = 1;
        public const int PARAMINDEX_EMPLOYEES_LASTNAME = 2;
        public const int PARAMINDEX_EMPLOYEES_DEPID = 3;
        public const int PARAMINDEX_EMPLOYEES_CARDID = 4;
        public const int PARAMINDEX_EMPLOYEES_LICENSEID = 5;

        public const string PARAMNAME_EMPLOYEES_INNERID = "@InnerID";
        public const string PARAMNAME_EMPLOYEES_FIRSTNAME = "@FirstName";
        public const string PARAMNAME_EMPLOYEES_LASTNAME = "@LastName";
        public const string PARAMNAME_EMPLOYEES_DEPID = "@DepartmentID";
        public const string PARAMNAME_EMPLOYEES_CARDID = "@CardID";

        public const int PARAMINDEX_MESSAGES_MSGTYPE = 0;
        public const int PARAMINDEX_MESSAGES_TEXT = 1;
        public const int PARAMINDEX_MESSAGES_RECEIVERID = 2;
        public const int PARAMINDEX_MESSAGES_STARTTIME = 3;
        public const int PARAMINDEX_MESSAGES_ENDTIME = 4;
        public const int PARAMINDEX_MESSAGES_LICENSEID = 5;

        public const string PARAMNAME_MESSAGES_MSGTYPE = "@MsgType";
        public const string PARAMNAME_MESSAGES_TEXT = "@Text";
        public const string PARAMNAME_MESSAGES_RECEIVERID = "@ReceiverID";
        public const string PARAMNAME_MESSAGES_STARTTIME = "@StartTime";
        public const string PARAMNAME_MESSAGES_ENDTIME = "@EndTime";

        public const string PARAMNAME_SCHEDULES_EMPLOYEEID = "@EmployeeId";
        public const string PARAMNAME_SCHEDULES_DEPARTMENTID = "@DepartmentId";
        public const string PARAMNAME_SCHEDULES_FROM = "@FromTime";
        public const string PARAMNAME_SCHEDULES_TO = "@ToTime";
        public const string PARAMNAME_SCHEDULES_BREAK = "@Break";

        public const int PARAMINDEX_SCHEDULES_EMPLOYEEID = 0;
        public const int PARAMINDEX_SCHEDULES_DEPARTMENTID = 1;
        public const int PARAMINDEX_SCHEDULES_FROM = 2;
        public const int PARAMINDEX_SCHEDULES_TO = 3;
        public const int PARAMINDEX_SCHEDULES_BREAK = 4;
        public const int PARAMINDEX_SCHEDULES_LICENSEID = 5;

        public const string PARAMNAME_TIMEBANKS_EMPLOYEEID = "@EmployeeId";
        public const string PARAMNAME_TIMEBANKS_LASTUPDATE = "@LastUpdate";
        public const string PARAMNAME_TIMEBANKS_AMOUNT = "@Amount";

        public const int PARAMINDEX_TIMEBANKS_EMPLOYEEID = 0;
        public const int PARAMINDEX_TIMEBANKS_LASTUPDATE = 1;
        public const int PARAMINDEX_TIMEBANKS_AMOUNT = 2;
        public const int PARAMINDEX_TIMEBANKS_LICENSEID = 3;

        public const string PARAMNAME_CONTACTS_EMPLOYEEID = "@EmployeeId";
        public const string PARAMNAME_CONTACTS_TYPE = "@Type";
        public const string PARAMNAME_CONTACTS_VALUE = "@Value";
        public const string PARAMNAME_CONTACTS_COMMENT = "@Comment";

        public const int PARAMINDEX_CONTACTS_EMPLOYEEID = 0;
        public const int PARAMINDEX_CONTACTSS_TYPE = 1;
        public const int PARAMINDEX_CONTACTS_VALUE = 2;
        public const int PARAMINDEX_CONTACTS_COMMENT = 3;
        public const int PARAMINDEX_CONTACTS_LICENSEID = 4;

        /// <summary>
        /// Clockings columns come with names only; there are no index constants for them.
        /// </summary>
        public const string COLNAME_CLOCKINGS_ID = "ID";
        public const string COLNAME_CLOCKINGS_EMPLOYEEID = "EmployeeID";
        public const string COLNAME_CLOCKINGS_DEPARTMENTID = "DepartmentID";
        public const string COLNAME_CLOCKINGS_TYPE = "Type";
        public const string COLNAME_CLOCKINGS_CLOCKEDTIME = "ClockedTime";
        public const string COLNAME_CLOCKINGS_SYNCHRONIZEDTIME = "SynchronizedTime";
        public const string COLNAME_CLOCKINGS_CLOCKINGCODE = "ClockingCode";
        public const string COLNAME_CLOCKINGS_WEBSERIALID = "WebSerialID";

        /// <summary>
        /// The ID, EmployeeID and DepartmentID spellings are the same as in the Clockings columns.
        /// </summary>
        public const string COLNAME_SCHEDULEDBREAKS_ID = "ID";
        public const string COLNAME_SCHEDULEDBREAKS_EMPLOYEEID = "EmployeeID";
        public const string COLNAME_SCHEDULEDBREAKS_DEPARTMENTID = "DepartmentID";
        public const string COLNAME_SCHEDULEDBREAKS_FROMTIME = "FromTime";
        public const string COLNAME_SCHEDULEDBREAKS_TOTIME = "ToTime";

        public const string PARAMNAME_SCHEDULEDBREAKS_ID = "@ID";
        public const string PARAMNAME_SCHEDULEDBREAKS_EMPLOYEEID = "@EmployeeID";
        public const string PARAMNAME_SCHEDULEDBREAKS_DEPARTMENTID = "@DepartmentID";
        public const string PARAMNAME_SCHEDULEDBREAKS_FROMTIME = "@FromTime";
        public const string PARAMNAME_SCHEDULEDBREAKS_TOTIME = "@ToTime";
        public const string PARAMNAME_SCHEDULEDBREAKS_WEBSERIALID = "@WebSerialID";

        public const int PARAMINDEX_SCHEDULEDBREAKS_EMPLOYEEID = 0;
        public const int PARAMINDEX_SCHEDULEDBREAKS_DEPARTMENTID = 1;
        public const int PARAMINDEX_SCHEDULEDBREAKS_FROMTIME = 2;
        public const int PARAMINDEX_SCHEDULEDBREAKS_TOTIME = 3;
        public const int PARAMINDEX_SCHEDULEDBREAKS_LICENSEID = 4;
    }
}
