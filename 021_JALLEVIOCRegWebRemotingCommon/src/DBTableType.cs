/*
 * Numbers eight table kinds from 0 to 7, in the same order as the name array built by
 * SharedFunctions.CreateTableNameArray.
 */
namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class DBTableType
    {
        public const int TABLE_DEPARTMENTS = 0;
        public const int TABLE_EMPLOYEES = 1;
        public const int TABLE_MESSAGES = 2;
        public const int TABLE_SCHEDULES = 3;
        public const int TABLE_PLANNEDBREAKS = 4;
        public const int TABLE_TIMEBANKS = 5;
        public const int TABLE_CONTACTS = 6;
        
        public const int TABLE_TASKS = 7;
        /// <summary>
        /// Accepts only 0 through 7, so a new table constant needs this upper bound raised as well.
        /// </summary>
        public static bool ValueIsValid( int iTableType )
        {
            if (iTableType < 0 || iTableType > 7)
            {
                return false;
            }
            return true;
        }
    }
}
