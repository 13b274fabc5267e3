/*
 * Holds terminal clocking rows and turns them into registration rows. ToRegistrations sends every
 * row through addRegRows. That method drops rows with the Undefined and Failed codes and builds
 * the clocking time from the Date text plus the TimeClocked hour count. It then records the
 * employee ID and adds one registration, or two for a department change. GetPeriod uses the same
 * time computation to find the earliest and latest clocking.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    /// <summary>
    /// Id is the primary key, so adding a second row with the same Id makes Rows.Add throw a
    /// ConstraintException. Date is kept as text and parsed only when a time is computed.
    /// </summary>
    [DesignerCategory("Code")]
    public class Clockings : DataTable
    {
        public const string TABLE_NAME = "Clockings";
        public const string ID_FIELD = "Id";
        public const string EMPLOYEEID_FIELD = "EmployeeId";
        public const string DEPARTMENTID_FIELD = "DepartmentId";
        public const string TYPE_FIELD = "Type";
        public const string DATE_FIELD = "Date";
        public const string ISSYNCHRONIZED_FIELD = "IsSynchronized";
        public const string TIMECLOCKED_FIELD = "TimeClocked";
        public const string ISFOREIGN_FIELD = "IsForeign";
        public const string CLOCKINGCODE_FIELD = "ClockingCode";

        public Clockings() {
            buildTable();
        }


        #region Private methods
        private void buildTable() {
            this.TableName = Clockings.TABLE_NAME;
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            this.PrimaryKey = new DataColumn[]{idColumn};

            this.Columns.Add(EMPLOYEEID_FIELD, typeof(int))
                .AllowDBNull = false;
            this.Columns.Add(DEPARTMENTID_FIELD, typeof(int));
            this.Columns.Add(TYPE_FIELD, typeof(int));
            this.Columns.Add(DATE_FIELD, typeof(string))
                .AllowDBNull = false;
            this.Columns.Add(ISSYNCHRONIZED_FIELD, typeof(bool))
                .AllowDBNull = false;
            this.Columns.Add(TIMECLOCKED_FIELD, typeof(decimal))
                .AllowDBNull = false;
            this.Columns.Add(ISFOREIGN_FIELD, typeof(bool))
                .AllowDBNull = false;
            this.Columns.Add(CLOCKINGCODE_FIELD, typeof(int));
        }
        #endregion


        #region Internal methods
        /// <summary>
        /// employeeIDs is a new Hashtable used as a set. Its keys are the distinct employee IDs of
        /// rows that produced registrations, and every value is null. fromWeb is passed unchanged
        /// into every registration row.
        /// </summary>
        internal static Registrations ToRegistrations(DataTable clockings, bool fromWeb, out Hashtable employeeIDs) 
        {
            Registrations regs = new Registrations();
            employeeIDs = new Hashtable();

            foreach (DataRow row in clockings.Rows)
            {
                addRegRows(ref regs, ref employeeIDs, row, fromWeb);
            }

            return regs;
        }

        private static void addRegRows(
            ref Registrations regs,
            ref Hashtable employeeIDs,
            DataRow clockingRow, 
            bool fromWeb
            )
        {
            // A row with an Undefined or Failed code adds nothing, not even its employee ID.
            ClockingCodes clockingCode = (ClockingCodes) clockingRow[CLOCKINGCODE_FIELD];

            if (clockingCode == ClockingCodes.Undefined
                || clockingCode == ClockingCodes.Failed)
            {
                return;
            }

            DateTime time = getTime(
                clockingRow);

            int employeeID = (int) clockingRow[EMPLOYEEID_FIELD];
            if (!employeeIDs.ContainsKey(employeeID))
            {
                employeeIDs.Add(employeeID, null);
            }

            // secondDepID keeps -1 unless the code is DepChange, and it is only read in that case.
            int mainDepID;
            int secondDepID = -1;

            // For a department change, Type holds the department that gets the Out row and
            // DepartmentId the one that gets the In row. For example, Type 5 and DepartmentId 7
            // give Out for 5 and In for 7, both at the same time.
            if (clockingCode == ClockingCodes.DepChange)
            {
                mainDepID = (int) clockingRow[TYPE_FIELD];
                secondDepID = (int) clockingRow[DEPARTMENTID_FIELD];
            }
            else
            {
                mainDepID = (int) clockingRow[DEPARTMENTID_FIELD];
            }

            RegCodes regCode = clockingCodeToRegCode(clockingCode);
            regs.AddNewRow(
                employeeID,
                mainDepID,
                time,
                regCode,
                fromWeb);

            if (clockingCode == ClockingCodes.DepChange)
            {
                regs.AddNewRow(
                    employeeID,
                    secondDepID,
                    time,
                    RegCodes.In,
                    fromWeb);
            }
        }

        private static DateTime getDate(DataRow clockingRow)
        {
            string dateStr = DataHelper.ToString(clockingRow[DATE_FIELD]);
            return DateTime.Parse(dateStr);
        }

        /// <summary>
        /// Adds the TimeClocked hours, converted to double, to the date from getDate, so 8.5 adds 8
        /// hours 30 minutes. DateTime.Parse uses the current culture, so the Date text must be in a
        /// form that culture accepts.
        /// </summary>
        private static DateTime getTime(DataRow clockingRow)
        {
            DateTime result = getDate(clockingRow);

            decimal decHour = (decimal) clockingRow[TIMECLOCKED_FIELD];
            TimeSpan ts = TimeSpan.FromHours((double) decHour);

            return result.Add(ts);
        }

        /// <summary>
        /// DepChange maps to Out here, and addRegRows adds the matching In row itself. Any code not
        /// listed throws.
        /// </summary>
        private static RegCodes clockingCodeToRegCode(ClockingCodes clockingCode)
        {
            switch (clockingCode)
            {
                case ClockingCodes.FirstTimeClockIn:
                case ClockingCodes.ClockIn:
                    return RegCodes.In;
                case ClockingCodes.ClockOut:
                case ClockingCodes.DepChange:
                    return RegCodes.Out;
                case ClockingCodes.BreakIn:
                    return RegCodes.BreakIn;
                case ClockingCodes.BreakOut:
                    return RegCodes.BreakOut;
                default:
                    throw new ApplicationException(
                        "Unknown clocking code - " + clockingCode.ToString());
            }
        }

        /// <summary>
        /// Scans every row, including Undefined and Failed ones. An empty table leaves minTime at
        /// DateTime.MaxValue and maxTime at DateTime.MinValue, and both are passed to DatePeriod as
        /// they are.
        /// </summary>
        internal static DatePeriod GetPeriod(DataTable clockings) 
        {
            DateTime minTime = DateTime.MaxValue;
            DateTime maxTime = DateTime.MinValue;
			foreach (DataRow row in clockings.Rows) 
            {
				DateTime time = getTime(
                    row);

                if (time > maxTime) maxTime = time;
                if (time < minTime) minTime = time;
			}
			return new DatePeriod(minTime, maxTime);
		}

        #endregion
    }
}
