/*
 * Stores lock periods, each a department, an inclusive start and end date, and a LockTypes value,
 * in a DataTable keyed by an auto-incremented LOCK_ID. IsLocked answers whether one department is
 * locked on one day. GetRowsInPeriod finds periods of any department that overlap a range. Static
 * helpers turn a row into localized text through Resources. LockedPeriodRecord is a plain holder
 * for the same three values outside a table.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class LockedPeriods : DataTable {
        public const string TABLE_NAME = "LOCKED_PERIODS";
        public const string LOCK_ID_FIELD = "LOCK_ID"; // Autoincrement, PK
        public const string DEP_ID_FIELD = "DEP_ID"; // NotNull
        public const string START_DATE_FIELD = "START_DATE";
        public const string END_DATE_FIELD = "END_DATE";
        public const string LOCK_TYPE_FIELD = "LOCK_TYPE"; // Enum: LockTypes

        public LockedPeriods() {
            buildTable();
        } // LockedPeriods

        /// <summary>
        /// Both dates and DEP_ID reject DBNull, while LOCK_TYPE may be empty. GetLockType treats an
        /// empty type as LockAll.
        /// </summary>
        private void buildTable() {
            TableName = TABLE_NAME;
            
            DataColumn lockIdColumn = Columns.Add(LOCK_ID_FIELD, typeof(Int32)); // Autoincrement PK
            lockIdColumn.AllowDBNull = false; lockIdColumn.AutoIncrement = true;
            lockIdColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { lockIdColumn };
            DataColumn depIdColumn = Columns.Add(DEP_ID_FIELD, typeof(Int32)); // NotNull
            depIdColumn.AllowDBNull = false;
            DataColumn startDateColumn = Columns.Add(START_DATE_FIELD, typeof(DateTime));
            startDateColumn.AllowDBNull = false;
            DataColumn endDateColumn = Columns.Add(END_DATE_FIELD, typeof(DateTime));
            endDateColumn.AllowDBNull = false;
            DataColumn lockTypeColumn = Columns.Add(LOCK_TYPE_FIELD, typeof(Int32));
        } // buildTable

        public static string GetDatePeriodText(DataRow lockedPeriod) {
            DateTime startDate = (DateTime)lockedPeriod[START_DATE_FIELD];
            DateTime endDate = (DateTime)lockedPeriod[END_DATE_FIELD];
            // ToShortDateString follows the current culture, so the text differs between machines.
            return string.Format("{0} ... {1}", startDate.ToShortDateString(), endDate.ToShortDateString());
        }

        public DataRow AddNewRow(int departmentID, DateTime startDate, DateTime endDate, LockTypes lockType) {
            DataRow newRow = NewRow();
            newRow[DEP_ID_FIELD] = departmentID; newRow[START_DATE_FIELD] = startDate;
            newRow[END_DATE_FIELD] = endDate; newRow[LOCK_TYPE_FIELD] = lockType;
            Rows.Add(newRow);
            return newRow;
        }

        /// <summary>
        /// Sugrąžina lentelės rodinį surikiuotą pagal DEP_ID ir START_DATE.
        /// </summary>
        public DataView GetSortedView() {
            DataView result = new DataView(this);
            // The view sorts by department first, then by period start within each department.
            result.Sort = string.Format("{0}, {1}", DEP_ID_FIELD, START_DATE_FIELD);
            return result;
        }


        /// <summary>
        /// Tikrinama, ar uždarytas nurodytas padalinys nurodytai datai.
        /// </summary>
        public bool IsLocked(int depID, DateTime date) {
            bool result = false;

            // Format item {4} is reused, so the day falls within the range when START_DATE <= day
            // <= END_DATE, inclusive at both ends. Example: a period from 1 to 31 January locks 31
            // January at 15:00, because the time is dropped. The lock type is not checked, so any
            // type counts.
            DataRow[] rows = Select(string.Format("{0} = {1} AND {2} <= '{4}' AND {3} >= '{4}'",
                DEP_ID_FIELD, depID, START_DATE_FIELD, END_DATE_FIELD, date.ToString("yyyy-MM-dd")));
            result = rows.Length > 0; 

            return result;
        } // IsLocked

        
        // Return all locked periods that intersect the given one.
        public DataRow[] GetRowsInPeriod(DateTime startDate, DateTime endDate) {
            // Standard overlap test, inclusive at both ends: a lock from 1 to 10 March overlaps a
            // range from 10 to 20 March. There is no department filter, so periods from every
            // department are returned.
            return Select(string.Format("{0} <= '{1}' AND {2} >= '{3}'",
                START_DATE_FIELD, endDate.ToString("yyyy-MM-dd"), 
                END_DATE_FIELD, startDate.ToString("yyyy-MM-dd")));
        }

        public static string GetDescText(DataRow lockedPeriodRow) {
            // The resource named "LockedPeriod" is used as a format string, with the period text
            // as its only argument.
            return Resources.GetStringFormat("LockedPeriod", new object[] { GetDatePeriodText(lockedPeriodRow) });
        }

        public static LockTypes GetLockType(DataRow lockPeriod) {
            // A DBNull or non-convertible type reads as LockAll.
            return (LockTypes)DataHelper.ToEnum(lockPeriod[LOCK_TYPE_FIELD], typeof(LockTypes), LockTypes.LockAll);
        }

        public static string GetLockTypeText(DataRow lockedPeriod) {
            LockTypes lockType = GetLockType(lockedPeriod);
            // The resource key is the enum member's name, so renaming a LockTypes member requires
            // a matching resource entry.
            return Resources.GetString(lockType.ToString());
        }
    }

    /// <summary>
    /// Holds a period's values without checking that StartDate is not after EndDate.
    /// </summary>
    public class LockedPeriodRecord {
        private DateTime startDate; private DateTime endDate; private LockTypes lockType;

        public DateTime StartDate {
            get {
                return startDate;
            }
            set {
                startDate = value;
            }
        }

        public DateTime EndDate {
            get {
                return endDate;
            }
            set {
                endDate = value;
            }
        }

        public LockTypes LockType {
            get {
                return lockType;
            }
            set {
                lockType = value;
            }
        }

        public LockedPeriodRecord(DateTime startDate, DateTime endDate, LockTypes lockType) {
            this.startDate = startDate;
            this.endDate = endDate;
            this.lockType = lockType;
        }
    }
}
