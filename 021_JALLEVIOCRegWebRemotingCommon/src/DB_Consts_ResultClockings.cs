/*
 * Gives the column names of a clockings result table together with their positions 0 to 5. Each
 * COLNAME constant pairs with the COLINDEX constant of the same suffix, and the date column is
 * stored under the name sDate.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public sealed class DB_Consts_ResultClockings
    {
        public const string COLNAME_CLOCKINGSPOK_ID = "Id";
        public const string COLNAME_CLOCKINGSPOK_EMPLOYEEID = "EmployeeId";
        public const string COLNAME_CLOCKINGSPOK_DATE = "sDate";
        public const string COLNAME_CLOCKINGSPOK_TIMECLOCKED = "TimeClocked";
        public const string COLNAME_CLOCKINGSPOK_CLOCKINGCODE = "ClockingCode";
        public const string COLNAME_CLOCKINGSPOK_TYPE = "Type";

        public const int COLINDEX_CLOCKINGSPOK_ID = 0;
        public const int COLINDEX_CLOCKINGSPOK_EMPLOYEEID = 1;
        public const int COLINDEX_CLOCKINGSPOK_DATE = 2;
        public const int COLINDEX_CLOCKINGSPOK_TIMECLOCKED = 3;
        public const int COLINDEX_CLOCKINGSPOK_CLOCKINGCODE = 4;
        public const int COLINDEX_CLOCKINGSPOK_TYPE = 5;
    }
}
