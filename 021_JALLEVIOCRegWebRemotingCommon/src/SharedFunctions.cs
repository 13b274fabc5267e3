/*
 * Builds a new eight-element array of table names whose positions match the DBTableType numbers,
 * so a table number can index it directly. Position 4 holds ScheduledBreaks for
 * TABLE_PLANNEDBREAKS. The array size is fixed and must grow together with DBTableType when a
 * table is added.
 */
using System.Data.SqlClient;
using JALLEVIO.CYLEBEX.Enums_Structures;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class SharedFunctions
    {

        public SharedFunctions()
            : base()
        {
        }

        public static string[] CreateTableNameArray()
        {
            string[] TableNameArray = new string[8];

            TableNameArray[0] = DB_Consts_Creg.TABLENAME_DEPARTMENTS;
            TableNameArray[1] = DB_Consts_Creg.TABLENAME_EMPLOYEES;
            TableNameArray[2] = DB_Consts_Creg.TABLENAME_MESSAGES;
            TableNameArray[3] = DB_Consts_Creg.TABLENAME_SCHEDULES;
            TableNameArray[4] = DB_Consts_Creg.TABLENAME_SCHEDULEDBREAKS;
            TableNameArray[5] = DB_Consts_Creg.TABLENAME_TIMEBANKS;
            TableNameArray[6] = DB_Consts_Creg.TABLENAME_CONTACTS;
            TableNameArray[7] = DB_Consts_Creg.TABLENAME_TASKS;

            return TableNameArray;

        }


    }
}
