/*
 * Holds employee absences as a typed DataTable and derives display text, day and hour counts,
 * overlap searches and the per-date time ranges an absence takes up. Searches build DataTable
 * filter expressions and return rows ordered by REST_OF_DAY and DATE_FROM. For one date,
 * GetStartEndTimes turns a row into a start and end time, and CountAbsenceTime, CoversTheDate,
 * IsPartOfDay and GetTimeString all build on it. GetAbsenceScope and GetRegAbsenceScope map each
 * covering row to its time strings against planned, agreed or registered time, holidays and
 * breaks. GetWorkedTime, CountAbsenceWorkCostTime and CountRemoveTBTime then read that map, and
 * reason rules are looked up in AbsenceReasons through REASON_ID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace JALLEVIO.BRARALIX.Common.Data {
    /// <summary>
    /// Typed absence data -- used to save, load and handle time absences if the employees
    /// </summary>
    [System.ComponentModel.DesignerCategory("Code")]
    public class Absences : DataTable {
        #region public constants

        /// <summary>
        /// Set as TableName by buildTable, so every instance built through the parameterless
        /// constructor carries this name.
        /// </summary>
        public const string TABLE_NAME = "ABSENCES";

        // absence fields
        public const string ID_FIELD = "ID";
        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string EMPLOYEE_NAME_FIELD = "EMPLOYEE_NAME";
        public const string EMPLOYEE_COUNTRY_CODE_FIELD = "EMPLOYEE_COUNTRY_CODE";
        public const string REASON_ID_FIELD = "REASON_ID";
        public const string DATE_FROM_FIELD = "DATE_FROM";
        /// <summary>
        /// DATE_TO may be null, and a null marks an open-ended absence. GetStartEndTimes and the
        /// period filter treat a full-day absence's DATE_TO as its last day, counted inclusively,
        /// whereas a part-of-day DATE_TO is the exact end time.
        /// </summary>
        public const string DATE_TO_FIELD = "DATE_TO";
        /// <summary>
        /// When true, DATE_FROM and DATE_TO carry times of day. When false or null, the absence is
        /// handled as whole days, and DataHelper.ToBool with a false default maps null to false.
        /// </summary>
        public const string PART_OF_DAY_FIELD = "PART_OF_DAY";
        /// <summary>
        /// Marks an absence whose scope is the remainder of the agreed day: agreed time outside
        /// planned or registered time, minus other absences booked that date.
        /// </summary>
        public const string REST_OF_DAY_FIELD = "REST_OF_DAY";
        public const string NOTE_FIELD = "NOTE";
        /// <summary>
        /// Stored as entered. None of the calculations here read it. The calculated count goes to
        /// DAY_COUNT through CountAbsenceDays.
        /// </summary>
        public const string MANUAL_DAY_COUNT_FIELD = "MANUAL_DAY_COUNT";

        // extra columns
        public const string TEXT_FIELD = "TEXT";
        public const string REASON_TEXT_FIELD = "REASON_TEXT";
        public const string REASON_SEARCH_TEXT_FIELD = "REASON_SEARCH_TEXT";
        public const string PAY_PLAN_FIELD = "PAY_PLAN";
        public const string DAY_COUNT_FIELD = "DAY_COUNT";
        /// <summary>
        /// Typed DateTime even though it holds a duration. CountAbsenceHours stores the span as the
        /// time of day added to today's date.
        /// </summary>
        public const string HOUR_COUNT_FIELD = "HOUR_COUNT";

        #endregion public constants



        /// <summary>
        /// Employee this table was built for. Only the one-argument constructor and the property
        /// set it.
        /// </summary>
        int employeeID;
        public int EmployeeID {
            get { return employeeID; }
            set { employeeID = value; }
        }

        // cosntructors

        public Absences(int employeeID)
            : this() {

            // The chained this() call has already built the schema by the time the employee is
            // recorded.
            this.employeeID = employeeID;
        }

        public Absences()
            : base() {

            buildTable();
        }

        // methods

        /// <summary>
        /// Constructs the table which will hold all the needed time absences data.
        /// </summary>
        private void buildTable() {
            TableName = TABLE_NAME;

            // create columns

            DataColumn col;

            // ID is the primary key, so Rows.Find(id) in AddRowsFrom and the "ID <> n" clause in
            // the period filter both rely on it. Auto-increment starts at 1 for rows added without
            // an ID.
            col = Columns.Add(ID_FIELD, typeof(int));
            col.AllowDBNull = false;
            col.AutoIncrement = true;
            col.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { col };


            // EMPLOYEE_ID, REASON_ID and DATE_FROM reject nulls. Several methods cast them
            // straight to int or DateTime.
            col = Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
            col.AllowDBNull = false;

            Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string));
            Columns.Add(EMPLOYEE_COUNTRY_CODE_FIELD, typeof(string));

            col = Columns.Add(REASON_ID_FIELD, typeof(int));
            col.AllowDBNull = false;

            col = Columns.Add(DATE_FROM_FIELD, typeof(DateTime));
            col.AllowDBNull = false;
            // No AllowDBNull restriction here, which is what lets an absence stay open-ended.
            Columns.Add(DATE_TO_FIELD, typeof(DateTime));

            Columns.Add(PART_OF_DAY_FIELD, typeof(bool));
            Columns.Add(REST_OF_DAY_FIELD, typeof(bool));
            Columns.Add(NOTE_FIELD, typeof(string));
            Columns.Add(MANUAL_DAY_COUNT_FIELD, typeof(int));

            // this the main field which is used for display
            Columns.Add(TEXT_FIELD, typeof(string));

            // extra columns
            Columns.Add(REASON_TEXT_FIELD, typeof(string));
            Columns.Add(REASON_SEARCH_TEXT_FIELD, typeof(string));
            // Holds an AbsencePayPlan object per row. GetPayPlan returns null for DBNull, and
            // PayOverAgreed treats a missing plan as true.
            Columns.Add(PAY_PLAN_FIELD, typeof(AbsencePayPlan));

            Columns.Add(DAY_COUNT_FIELD, typeof(int));
            Columns.Add(HOUR_COUNT_FIELD, typeof(DateTime));
        }

        /// <summary>
        /// Calculate and return Absences.TEXT string from absence rows
        /// </summary>
        /// <param name="absenceRows"></param>
        /// <returns></returns>
        public static string GetAbsenceText(DataRow[] absenceRows) {
            // Arrays implement IEnumerator-based enumeration, so both overloads share one
            // implementation.
            return GetAbsenceText(absenceRows.GetEnumerator());
        }
        public static string GetAbsenceText(IEnumerator absenceRowEnumerator) {
            StringBuilder sb = new StringBuilder();

            // Joins the TEXT value of each row with line breaks. The separator goes in only before
            // the second and later rows, so no row gives an empty string and one row gives its
            // text alone.
            while (absenceRowEnumerator.MoveNext()) {
                if (sb.Length > 0) {
                    sb.AppendLine();
                }

                DataRow absenceRow = (DataRow)absenceRowEnumerator.Current;
                sb.Append(DataHelper.ToString(absenceRow[TEXT_FIELD]));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Update TEXT, REASON_TEXT and REASON_SEARCH_TEXT fields of an absence row from current absence reason fields.
        /// </summary>
        /// <param name="absenceRow"></param>
        public static void UpdateAbsenceText(DataRow absenceRow, AbsenceReasons absenceReasons) {
            // The state is captured before the three writes, because writing to an Unchanged row
            // turns it into Modified.
            bool acceptChanges = absenceRow.RowState == DataRowState.Unchanged;

            // current absence reason fields in absence row
            absenceRow[TEXT_FIELD] = GetAbsenceText(absenceRow, absenceReasons);
            absenceRow[REASON_TEXT_FIELD] = GetAbsenceReasonText(absenceRow, absenceReasons);
            absenceRow[REASON_SEARCH_TEXT_FIELD] = GetAbsenceReasonSearchText(absenceRow, absenceReasons);

            // AcceptChanges puts an unchanged row back to Unchanged, so refreshing the derived
            // text columns does not count as a user edit. Rows that were Added or Modified stay as
            // they were.
            if (acceptChanges) {
                absenceRow.AcceptChanges();
            }
        }

        /// <summary>
        /// Update TEXT, REASON_TEXT and REASON_SEARCH_TEXT fields of all the absence rows from current absence reason fields.
        /// </summary>
        /// <param name="absenceReasons"></param>
        public void UpdateAbsenceText(AbsenceReasons absenceReasons) {
            // Refreshes all rows, for example after reason names change. Each row keeps its own
            // state through the static overload.
            foreach (DataRow absenceRow in Rows) {
                UpdateAbsenceText(absenceRow, absenceReasons);
            }
        }


        /// <summary>
        /// Calculate and return Absences.DAY_COUNT field value from absence row
        /// </summary>
        /// <param name="absenceRow"></param>
        /// <param name="defaultDateTo">if DATE_TO empty use this value instead</param>
        /// <returns>number of days, not less than 0</returns>
        public static object CountAbsenceDays(DataRow absenceRow, DateTime defaultDateTo) {
            // DATE_FROM is cast directly, which relies on the non-null column rule. The time part
            // is dropped on both ends, so only calendar days count.
            DateTime dateFrom = (DateTime)absenceRow[DATE_FROM_FIELD];
            DateTime _from = dateFrom.Date;
            DateTime _to = DataHelper.ToDateTime(absenceRow[DATE_TO_FIELD], defaultDateTo).Date;
            // Inclusive count: an absence from the 3rd to the 5th gives 2 + 1 = 3 days, and a
            // same-day absence gives 1. If DATE_TO lies two days before DATE_FROM the value is -1
            // and is clamped to 0.
            int days = _to.Subtract(_from).Days + 1;
            if (days < 0) {
                days = 0;
            }

            return days;
        }

        /// <summary>
        /// Calculate and return Absences.HOUR_COUNT field value from absence row
        /// </summary>
        /// <param name="row"></param>
        /// <returns></returns>
        public static object CountAbsenceHours(DataRow absenceRow) {
            DateTime _from = (DateTime)absenceRow[DATE_FROM_FIELD];
            // A null DATE_TO becomes DateTime.MaxValue, so an open-ended absence never falls on
            // the same date as its start and yields DBNull.
            DateTime _to = DataHelper.ToDateTime(absenceRow[DATE_TO_FIELD], DateTime.MaxValue);
            // Hours are returned only for a part-of-day absence that starts and ends on one date.
            // From 09:00 to 11:30 the span is 2:30, returned as today's date at 02:30 to fit the
            // DateTime HOUR_COUNT column.
            if (IsPartOfDay(absenceRow) && _from.Date == _to.Date) {
                return DateTime.Today.Add(_to.Subtract(_from));
            }
            return DBNull.Value;
        }

        /// <summary>
        /// Calculate and return Absences.TEXT string from absence row
        /// </summary>
        /// <param name="absenceRow"></param>
        /// <param name="absenceReasonRow">absence reason row</param>
        /// <returns></returns>
        public static string GetAbsenceText(DataRow absenceRow, AbsenceReasons absenceReasons) {
            return GetAbsenceText(absenceRow, absenceReasons, true);
        }
        public static string GetAbsenceText(DataRow absenceRow, AbsenceReasons absenceReasons, bool withTime) {
            // Rows.Find uses the primary key of the reasons table. An unknown ID gives a null
            // reason row, which is passed on to AbsenceReasons.GetAbsenceReasonText.
            int reasonID = (int)absenceRow[REASON_ID_FIELD];
            DataRow reasonRow = absenceReasons.Rows.Find(reasonID);
            return GetAbsenceText(absenceRow, reasonRow, withTime);
        }
        public static string GetAbsenceText(DataRow absenceRow, DataRow absenceReasonRow, bool withTime) {
            string reason = AbsenceReasons.GetAbsenceReasonText(absenceReasonRow);
            string extra = DataHelper.ToString(absenceRow[NOTE_FIELD]);

            if (withTime) {
                DateTime from = DataHelper.ToDateTime(absenceRow[DATE_FROM_FIELD]);
                DateTime to = DataHelper.ToDateTime(absenceRow[DATE_TO_FIELD]);
                // Missing flags count as false. PART_OF_DAY decides whether the dates print with
                // the short date-time format or as plain short dates.
                bool partOfDay = DataHelper.ToBool(absenceRow[PART_OF_DAY_FIELD], false);
                bool restOfDay = DataHelper.ToBool(absenceRow[REST_OF_DAY_FIELD], false);
                string shortDateTimeFormat = Common.CommonFunctions.GetShortDateTimeFormat();
                string fromString = partOfDay ? from.ToString(shortDateTimeFormat) : from.ToShortDateString();
                // When the converted DATE_TO is not later than DateTime.MinValue, "..." is shown
                // instead of an end.
                string toString = to > DateTime.MinValue ? (partOfDay ? to.ToString(shortDateTimeFormat) : to.ToShortDateString()) : "...";

                if (extra != null && extra.Length > 0) {
                    // The rest-of-day suffix is placed right after the reason and note. A null
                    // argument formats as an empty string. For example, reason "Sick", note "flu"
                    // and a rest-of-day flag give "Sick (flu) - <RestOfDay text> : <from> - <to>".
                    return string.Format("{0} ({1}){4} : {2} - {3}", reason, extra, fromString, toString, restOfDay ? string.Format(" - {0}", Resources.GetString("RestOfDay")) : null);
                } else {
                    return string.Format("{0}{3} : {1} - {2}", reason, fromString, toString, restOfDay ? string.Format(" - {0}", Resources.GetString("RestOfDay")) : null);
                }
            } else {
                // Without times, the note is added in parentheses only when it is non-empty.
                // Otherwise only the reason text comes back.
                if (extra != null && extra.Length > 0) {
                    return string.Format("{0} ({1})", reason, extra);
                } else {
                    return reason;
                }
            }
        }

        private static string GetAbsenceReasonText(DataRow absenceRow, AbsenceReasons absenceReasons) {
            // Full name and search text both come from AbsenceReasons by the row's REASON_ID.
            // UpdateAbsenceText stores them in REASON_TEXT and REASON_SEARCH_TEXT.
            int reasonID = (int)absenceRow[REASON_ID_FIELD];
            return absenceReasons.GetAbsenceReasonFullName(reasonID);
        }
        private static string GetAbsenceReasonSearchText(DataRow absenceRow, AbsenceReasons absenceReasons) {
            int reasonID = (int)absenceRow[REASON_ID_FIELD];
            return absenceReasons.GetAbsenceReasonSearchText(reasonID);
        }

        /// <summary>
        /// find absences that start on the specified date
        /// </summary>
        /// <param name="employeeID">employee ID</param>
        /// <param name="dateFrom">date, time part discarded</param>
        /// <param name="dateTo">times part ignored, note that the value is increased by 1 day len</param>
        /// <param name="exceptAbsenceRow"></param>
        /// <returns></returns>
        public DataRow[] FindDateAbsences(int employeeID, DateTime dateFrom, DateTime dateTo, DataRow exceptAbsenceRow) {
            // The end is moved to the start of the next day, so dateFrom = dateTo = the 5th
            // searches the half-open period from the 5th 00:00 up to the 6th 00:00.
            return FindPeriodAbsences(employeeID, dateFrom.Date, dateTo.Date.AddDays(1), exceptAbsenceRow);
        }

        public DataRow[] FindDateAbsences(DateTime dateFrom, DateTime dateTo, DataRow exceptAbsenceRow) {
            // -1 means no employee, so GetFindPeriodAbsencesFilter leaves out the EMPLOYEE_ID
            // clause and searches every employee.
            return FindPeriodAbsences(-1, dateFrom.Date, dateTo.Date.AddDays(1), exceptAbsenceRow);
        }

        public DataRow[] FindPeriodAbsences(int employeeID, DateTime dateFrom, DateTime dateTo, DataRow exceptAbsenceRow) {
            string filter = GetFindPeriodAbsencesFilter(employeeID, dateFrom, dateTo, exceptAbsenceRow);
            // Rows come back sorted by REST_OF_DAY and then DATE_FROM. AbsenceTimeValidate shows
            // their text in this order.
            return Select(filter, string.Format("{0}, {1}", REST_OF_DAY_FIELD, DATE_FROM_FIELD));
        }

        /// <summary>
        /// An absence overlaps a period if its DATE_FROM is before the end of period and its DATE_TO is after the start of period.
        /// If DATE_TO == null then the absence should overlap all periods in the future which means since that absence start
        /// </summary>
        /// <param name="dateFrom">start the of period involved</param>
        /// <param name="dateTo">end of the period involved</param>
        /// <returns>filter expression selecting the absences in the specified period</returns>
        public string GetFindPeriodAbsencesFilter(int employeeID, DateTime dateFrom, DateTime dateTo, DataRow exceptAbsenceRow) {
            string filter;
            // Overlap test: the absence starts before the period ends and either has no end, ends
            // after the period starts, or is a whole-day absence whose DATE_TO equals the period's
            // start date. The last case keeps a full-day absence ending on the 5th, stored as the
            // 5th 00:00, in a search starting on the 5th.
            if (exceptAbsenceRow != null) {
                int exceptID = (int)exceptAbsenceRow[ID_FIELD];
                // The exception row is left out by its ID. This lets an edited absence be checked
                // without clashing with itself. Dates are put into the expression as quoted text.
                filter = string.Format("{0} < '{1}' AND ({2} Is NULL OR {2} > '{3}' OR ({2} = '{4}' AND ({5} Is Null OR {5} = False))) AND {6} <> {7}",
                    DATE_FROM_FIELD, dateTo,
                    DATE_TO_FIELD, dateFrom,
                    dateFrom.Date, PART_OF_DAY_FIELD,
                    ID_FIELD, exceptID);
            } else {
                filter = string.Format("{0} < '{1}' AND ({2} Is NULL OR {2} > '{3}'  OR ({2} = '{4}' AND ({5} Is Null OR {5} = False)))",
                    DATE_FROM_FIELD, dateTo,
                    DATE_TO_FIELD, dateFrom,
                    dateFrom.Date, PART_OF_DAY_FIELD);
            }

            // The employee clause is put in front of the period clause with AND, and only when a
            // real employee ID is given.
            if (employeeID != -1) {
                filter = string.Format("{0} = {1} AND {2}", EMPLOYEE_ID_FIELD, employeeID, filter);
            }

            return filter;
        }

        public DataRow[] FindReasonAbsences(int reasonID) {
            // Sorted by start date. Useful for finding which absences still use a reason.
            return Select(string.Format("{0} = {1}", REASON_ID_FIELD, reasonID), DATE_FROM_FIELD);
        }

        public void AbsenceTimeValidate(object sender, EmployeeRecord employee, DataRow absenceRow, DateTime startDate, DateTime endDate, bool hasEndDate, bool partOfDay, bool restOfDay, out bool error, out string anotherAbsenceText) {
            error = false;
            anotherAbsenceText = null;

            // The validated row is passed as the exception, so its saved version does not count as
            // a clash with its edited one.
            DataRow[] anotherAbsenceRows = FindPeriodAbsences(employee.EmployeeID, startDate, endDate, absenceRow);

            if (anotherAbsenceRows.Length > 0) {
                // Part-day and rest-of-day absences may share a day. A new part-day absence
                // clashes only with overlapping rows that are not rest-of-day. A new rest-of-day
                // absence clashes only with overlapping rows that are not part-day.
                if (partOfDay || restOfDay) {
                    // ignore day absences after code changes
                    foreach (DataRow row in anotherAbsenceRows) {
                        // For example, a part-day absence from 09:00 to 11:00 on a day with a
                        // rest-of-day absence passes, while one on a day with a full-day absence
                        // sets error. The text then lists every overlapping row, not only the
                        // clashing one.
                        if ((partOfDay && !IsRestOfDay(row)) || (restOfDay && !IsPartOfDay(row))) {
                            error = true;
                            anotherAbsenceText = GetAbsenceText(anotherAbsenceRows);
                            return;
                        }
                    }
                } else {
                    // A new full-day absence clashes with any overlapping absence at all.
                    error = true;
                    anotherAbsenceText = GetAbsenceText(anotherAbsenceRows);
                }
            }
        }

        public bool IsAbsenceCell(int employeeID, DateTime date, out DataRow[] absenceRows) {
            // A cell holds an absence when any absence of the employee overlaps that whole
            // calendar date.
            absenceRows = FindDateAbsences(employeeID, date, date, null);
            return absenceRows.Length > 0;
        }
        public bool IsAbsenceCell(int employeeID, string colName, out DataRow[] absenceRows) {
            // The column name is read as a date with DateTime.Parse, which throws FormatException
            // for a name that is not a date in the current culture.
            return IsAbsenceCell(employeeID, DateTime.Parse(colName), out absenceRows);
        }

        public static bool IsPartOfDay(DataRow absenceRow) {
            return DataHelper.ToBool(absenceRow[PART_OF_DAY_FIELD], false);
        }
        public static bool IsRestOfDay(DataRow absenceRow) {
            return DataHelper.ToBool(absenceRow[REST_OF_DAY_FIELD], false);
        }
        public static bool IsPartOfDay(DataRow absenceRow, DateTime date) {
            TimeSpan absenceTime = CountAbsenceTime(absenceRow, date);
            // A full day yields 24:00 on that date, which is not below 23:59:59. Eight hours does
            // fall below it. This overload judges the actual time on one date, whereas the
            // one-argument overload reads only the stored flag.
            return absenceTime < new TimeSpan(23, 59, 59);
        }
        
        public static TimeSpan CountAbsenceTime(string absenceTimeString, bool worked, ref IList<string> workedTimeStrings) {
            TimeSpan result = TimeSpan.Zero;

            // Only an absence (worked false) consumes time. The absence's overlap with each worked
            // range is cut away, non-overlapping ranges are copied through, and the caller's list
            // is replaced through the ref parameter.
            IList<string> replacedTimeStrings = !worked ? new List<string>() : null;

            string intersection;

            foreach (string workedTimeString in workedTimeStrings) {

                if (CommonFunctions.TimesIntersect(absenceTimeString, workedTimeString, out intersection)) {

                    // The overlap length is added for every worked range the absence meets,
                    // whether or not it is worked, so the result is the absence time that falls
                    // inside worked time.
                    result += CommonFunctions.CalculateTime(intersection);

                    if (!worked) {
                        CommonFunctions.CutOneTimeString(workedTimeString, intersection, ref replacedTimeStrings);
                    }

                } else {
                    if (!worked) {

                        replacedTimeStrings.Add(workedTimeString);
                    }
                }
            }

            if (!worked) {
                workedTimeStrings = replacedTimeStrings;
            }

            return result;
        }

        public static TimeSpan CountAbsenceTime(DataRow absenceRow, DateTime date) {
            TimeSpan start;
            TimeSpan end;

            GetStartEndTimes(absenceRow, date, out start, out end);

            // An empty or inverted span on that date gives zero rather than a negative time.
            if (end > start) {
                return end - start;
            } else {
                return TimeSpan.Zero;
            }
        }

        public static string GetTimeString(DataRow absenceRow, DateTime date) {
            TimeSpan start;
            TimeSpan end;

            GetStartEndTimes(absenceRow, date, out start, out end);

            return CommonFunctions.BuildTimeString(start, end, TimeSpan.Zero, false);
        }

        public static bool IsOneDay(DataRow absenceRow) {
            DateTime from = DataHelper.ToDateTime(absenceRow[DATE_FROM_FIELD]);
            // A null DATE_TO becomes DateTime.MaxValue, so an open-ended absence does not count as
            // one day unless it starts on that final date.
            DateTime to = DataHelper.ToDateTime(absenceRow[DATE_TO_FIELD], DateTime.MaxValue);
            return from.Date == to.Date;
        }

        /// <summary>
        /// Calculate the time when absence is ongoing per single day
        /// </summary>
        /// <param name="absenceRow"></param>
        /// <param name="date"></param>
        /// <param name="start"></param>
        /// <param name="end"></param>
        public static void GetStartEndTimes(DataRow absenceRow, DateTime date, out TimeSpan start, out TimeSpan end) {
            DateTime from = DataHelper.ToDateTime(absenceRow[DATE_FROM_FIELD]);
            DateTime to = DataHelper.ToDateTime(absenceRow[DATE_TO_FIELD], DateTime.MaxValue);
            bool partOfDay = DataHelper.ToBool(absenceRow[PART_OF_DAY_FIELD], false);

            // Whole-day absences keep an inclusive last date. Adding a day makes DATE_TO the 3rd
            // into the 4th 00:00, so the 3rd is covered in full. Open-ended rows already sit at
            // MaxValue and are not moved, which also avoids an overflow.
            if (!partOfDay && to < DateTime.MaxValue) {
                to = to.AddDays(1);
            }

            // The absence is combined with the requested day: from with date through DateTimeMax,
            // and to with the next midnight through DateTimeMin.
            from = CommonFunctions.DateTimeMax(from, date);
            to = CommonFunctions.DateTimeMin(to, date.AddDays(1));

            start = from.TimeOfDay;
            // When the absence ends before it starts on this day, start and end are equal, and
            // CountAbsenceTime reports zero.
            if (to < from) {
                end = start;
            } else {
                // If the combined end lies on a later date than the start, as midnight of the next
                // day does, end becomes 24:00. From 09:00 to the next midnight that gives 15
                // hours, while an end at 11:30 the same day gives 11:30.
                end = to.Date > from.Date ? new TimeSpan(24, 0, 0) : to.TimeOfDay;   // covers days partially
            }
        }

        public static bool CoversTheDate(DataRow absenceRow, DateTime date) {
            TimeSpan absenceTime = CountAbsenceTime(absenceRow, date);

            // Exactly zero time on the date, such as a part-day absence ending at that day's
            // 00:00, does not count as covering it.
            return absenceTime > TimeSpan.Zero;
        }

        public static AbsencePayPlan GetPayPlan(DataRow absenceRow) {
            if (absenceRow[PAY_PLAN_FIELD] == DBNull.Value) {
                return null;
            }
            return (AbsencePayPlan)absenceRow[PAY_PLAN_FIELD];
        }

        public static bool PayOverAgreed(DataRow absenceRow) {
            AbsencePayPlan payPlan = GetPayPlan(absenceRow);
            if (payPlan == null) {
                // With no pay plan, pay over agreed time is allowed by default.
                return true;
            } else {
                return payPlan.PayOverAgreed;
            }
        }




        /// <summary>
        /// Returns, for one date, each covering absence row mapped to the time strings it takes up,
        /// plus an out list of the overall absence span. onlyPartDay limits the result to part-day
        /// rows. The full-day branch reassigns agreedTime, so rows that come after it in the loop
        /// see the holiday-cut version.
        /// </summary>
        public static IDictionary<DataRow, IList<string>> GetAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, out IList<string> absenceScopeTimeStrings, bool onlyPartDay) {
            IDictionary<DataRow, IList<string>> absenceScope = new Dictionary<DataRow, IList<string>>();
            absenceScopeTimeStrings = new List<string>();

            if (absenceRows != null && absenceRows.Length > 0) {

                // Holiday time is worked out once per call, on a copy of agreed time so the ref
                // call cannot change the caller's instance. It stays null on non-holiday dates.
                TimeStringCol holidays = null;
                if (isHoliday) {
                    TimeStringCol holidayScope = agreedTime.GetClone();
                    holidays = HolidaysInPeriod.GetHolidayTime(holidayRow, ref holidayScope);
                    holidays = holidays.RemoveGaps();
                }

                // Moving the rest-of-day row to the front makes its scope list get written first,
                // so part-day rows that follow add to it rather than being replaced by it.
                DataRow[] rows = getAbsenceRowsSortedRestOfDayFirst(absenceRows);

                foreach (DataRow absenceRow in rows) {

                    // Rows that do not cover the date are skipped, so absenceRows may hold
                    // absences for a whole period.
                    if (!CoversTheDate(absenceRow, date)) {
                        continue;
                    }

                    bool excludeHolidays = ShouldExcludeHolidays(absenceRow, absenceReasons);

                    // Part-day on this date uses the absence's own hours. A long absence's single
                    // full day falls through to the branches below even when PART_OF_DAY is set.
                    if (IsPartOfDay(absenceRow, date)) {
                        string absenceTimeString = GetTimeString(absenceRow, date);
                        TimeStringCol ts = new TimeStringCol(absenceTimeString);

                        if (excludeHolidays) {
                            ts = ts.CutTimeStrings(holidays);
                        }

                        // The overall list keeps breaks, while the per-row list has planned breaks
                        // cut unless the reason excludes holidays and the date is a holiday.
                        IList<string> timeStrings = ts.ToTimeStringList(true);
                        foreach (string timeString in timeStrings) {
                            absenceScopeTimeStrings.Add(timeString);
                        }

                        if (!excludeHolidays || !isHoliday) {
                            ts = ts.CutBreaks(plannedTime.GetBreaks());
                        }

                        timeStrings = ts.ToTimeStringList(true);
                        absenceScope.Add(absenceRow, timeStrings);

                    } else if (!onlyPartDay && IsRestOfDay(absenceRow)) {

                        // The extra agreed break over the planned break. An agreed break of 45
                        // minutes against a planned one of 30 minutes gives 15 minutes, and a
                        // smaller agreed break gives zero instead of a negative value.
                        TimeSpan agreedOvertimeLength = agreedTime.BreakLength > plannedTime.BreakLength ? agreedTime.BreakLength - plannedTime.BreakLength : TimeSpan.Zero;
                        TimeStringCol agreedTimeOvertimePart = agreedTime.GetBreaks();
                        TimeStringCol regTimeWithoutBreak = agreedTime.GetClone();
                        regTimeWithoutBreak.SetBreakLength(TimeSpan.Zero);
                        // Remaining part of the agreed day: agreed time with its break removed,
                        // minus planned time, and then minus every other absence booked that date.
                        // GetTimeStringCol skips this row itself.
                        TimeStringCol restOfDayTS = regTimeWithoutBreak.CutTimeStrings(plannedTime);

                        TimeStringCol bookedTS = GetTimeStringCol(absenceRows, date, absenceRow);
                        restOfDayTS = restOfDayTS.CutTimeStrings(bookedTS);

                        if (excludeHolidays) {
                            restOfDayTS = restOfDayTS.CutTimeStrings(holidays);
                        }

                        // The overall list is replaced here, not added to. When breaks apply, the
                        // agreed overtime break length is set first, so the out list includes it
                        // while the per-row scope has the agreed breaks cut.
                        if (!excludeHolidays || !isHoliday) {
                            restOfDayTS.SetBreakLength(agreedOvertimeLength);
                            absenceScopeTimeStrings = restOfDayTS.ToTimeStringList(true);
                            restOfDayTS = restOfDayTS.CutBreaks(agreedTimeOvertimePart);
                        } else {
                            absenceScopeTimeStrings = restOfDayTS.ToTimeStringList(true);
                        }

                        absenceScope.Add(absenceRow, restOfDayTS.ToTimeStringList(true));

                    } else if (!onlyPartDay) {
                        // A full-day absence on a holiday is measured on agreed time, and on other
                        // days on planned time with the agreed breaks cut.
                        if (isHoliday) {
                            if (excludeHolidays) {
                                agreedTime = agreedTime.CutTimeStrings(holidays);
                            }

                            absenceScopeTimeStrings = agreedTime.ToTimeStringList(true);

                            TimeStringCol time;
                            // Inside this branch isHoliday is already true, so the choice rests on
                            // excludeHolidays: keep the holiday-cut agreed time with its breaks,
                            // or cut the breaks.
                            if (excludeHolidays && isHoliday) {
                                time = agreedTime.GetClone();
                            } else {
                                time = agreedTime.CutBreaks();
                            }

                            absenceScope.Add(absenceRow, time.ToTimeStringList(false));

                        } else {
                            absenceScopeTimeStrings = plannedTime.ToTimeStringList(true);
                            TimeStringCol time = plannedTime.CutBreaks(agreedTime.GetBreaks());
                            absenceScope.Add(absenceRow, time.ToTimeStringList(false));
                        }
                    }
                }
            }

            return absenceScope;
        }

        public static IDictionary<DataRow, IList<string>> GetAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, out IList<string> absenceScopeTimeStrings) {
            return GetAbsenceScope(absenceRows, absenceReasons, date, plannedTime, agreedTime, isHoliday, holidayRow, out absenceScopeTimeStrings, false);
        }

        public static TimeStringCol GetAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, bool onlyPartDay) {
            IList<string> absenceScopeTimeStrings;
            GetAbsenceScope(absenceRows, absenceReasons, date, plannedTime, agreedTime, isHoliday, holidayRow, out absenceScopeTimeStrings, onlyPartDay);
            return TimeStringCol.FromTimeStringList(absenceScopeTimeStrings);
        }

        public static TimeStringCol GetAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow) {
            return GetAbsenceScope(absenceRows, absenceReasons, date, plannedTime, agreedTime, isHoliday, holidayRow, false);
        }

        /// <summary>
        /// Same flow as GetAbsenceScope, but measured against registered time. Full-day absences
        /// take only the planned or agreed time not already registered, and a break owed from a
        /// rest-of-day absence is passed on to later full-day rows.
        /// </summary>
        public static IDictionary<DataRow, IList<string>> GetRegAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol regTime, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, out IList<string> absenceScopeTimeStrings, bool onlyPartDay) {
            IDictionary<DataRow, IList<string>> absenceScope = new Dictionary<DataRow, IList<string>>();
            absenceScopeTimeStrings = new List<string>();

            if (absenceRows != null && absenceRows.Length > 0) {

                TimeStringCol holidays = null;
                TimeStringCol holidaysOnPlan = null;
                // On holidays, registered time is widened by the holiday part of planned time, so
                // full-day scopes do not claim planned holiday hours.
                TimeStringCol adjustedRegTime = regTime;
                if (isHoliday) {
                    TimeStringCol holidayScope = agreedTime.GetClone();
                    holidays = HolidaysInPeriod.GetHolidayTime(holidayRow, ref holidayScope);
                    holidays = holidays.RemoveGaps();

                    // holidaysOnPlan is holiday time measured on a copy of planned time. The loop
                    // cuts it from every scope, and it stays null on non-holiday dates.
                    TimeStringCol holidayScopeOnPlan = plannedTime.GetClone();
                    holidaysOnPlan = HolidaysInPeriod.GetHolidayTime(holidayRow, ref holidayScopeOnPlan);
                    adjustedRegTime = regTime.Join(holidaysOnPlan);
                }

                // MinValue means no rest-of-day row has set a needed break yet.
                // adjustAbsenceTimeAccToRegTime then computes the break from plan and registered
                // breaks itself.
                TimeSpan partDayAbsenceBreakNeeded = TimeSpan.MinValue;
                DataRow[] rows = getAbsenceRowsSortedRestOfDayFirst(absenceRows);

                foreach (DataRow absenceRow in rows) {

                    if (!CoversTheDate(absenceRow, date)) {
                        continue;
                    }

                    bool excludeHolidays = ShouldExcludeHolidays(absenceRow, absenceReasons);

                    if (IsPartOfDay(absenceRow, date)) {
                        string absenceTimeString = GetTimeString(absenceRow, date);

                        TimeStringCol ts = new TimeStringCol(absenceTimeString);
                        ts = ts.CutTimeStrings(holidaysOnPlan);

                        if (excludeHolidays) {
                            ts = ts.CutTimeStrings(holidays);
                        }

                        IList<string> timeStrings = ts.ToTimeStringList(true);
                        foreach (string timeString in timeStrings) {
                            absenceScopeTimeStrings.Add(timeString);
                        }

                        if (!excludeHolidays || !isHoliday) {
                            ts = ts.CutBreaks(plannedTime.GetBreaks());
                        }

                        timeStrings = ts.ToTimeStringList(true);
                        absenceScope.Add(absenceRow, timeStrings);

                    } else if (!onlyPartDay && IsRestOfDay(absenceRow)) {

                        // Overtime break here is compared with the registered break rather than
                        // the planned one. An agreed break of 45 minutes against a registered one
                        // of 30 minutes gives 15 minutes.
                        TimeSpan agreedOvertimeLength = agreedTime.BreakLength > regTime.BreakLength ? agreedTime.BreakLength - regTime.BreakLength : TimeSpan.Zero;
                        TimeStringCol agreedTimeOvertimePart = agreedTime.GetBreaks();
                        TimeStringCol agreedTimeWithoutBreak = agreedTime.GetClone();
                        agreedTimeWithoutBreak.SetBreakLength(TimeSpan.Zero);
                        // The remainder is agreed time outside registered time, minus other
                        // absences that date and minus planned holiday time.
                        TimeStringCol restOfDayTS = agreedTimeWithoutBreak.CutTimeStrings(regTime);

                        TimeStringCol bookedTS = GetTimeStringCol(absenceRows, date, absenceRow);
                        restOfDayTS = restOfDayTS.CutTimeStrings(bookedTS);
                        restOfDayTS = restOfDayTS.CutTimeStrings(holidaysOnPlan);

                        if (excludeHolidays) {
                            restOfDayTS = restOfDayTS.CutTimeStrings(holidays);
                        }

                        if (!excludeHolidays || !isHoliday) {
                            restOfDayTS.SetBreakLength(agreedOvertimeLength);
                            // Records how much of the overtime break this remainder could not
                            // hold. Rest-of-day rows run first, so a full-day row in the same call
                            // gets the value through the ref argument.
                            partDayAbsenceBreakNeeded = agreedOvertimeLength - restOfDayTS.BreakLength;
                            absenceScopeTimeStrings = restOfDayTS.ToTimeStringList(true);
                            restOfDayTS = restOfDayTS.CutBreaks(agreedTimeOvertimePart);
                        } else {
                            absenceScopeTimeStrings = restOfDayTS.ToTimeStringList(true);
                        }

                        absenceScope.Add(absenceRow, restOfDayTS.ToTimeStringList(true));

                    } else if (!onlyPartDay) {

                        // On holidays agreed time is both the planned and the absence time. On
                        // other days planned time is. Registered time, widened by planned
                        // holidays, is what gets cut away.
                        TimeStringCol absenceScopeAccPlan = adjustAbsenceTimeAccToRegTime(
                            adjustedRegTime,
                            isHoliday ? agreedTime : plannedTime,
                            agreedTime,
                            isHoliday ? agreedTime : plannedTime,
                            false,
                            ref partDayAbsenceBreakNeeded);
                        // Planned holiday time is always cut. Agreed holiday time is cut too only
                        // when the reason excludes holidays.
                        absenceScopeAccPlan = absenceScopeAccPlan.CutTimeStrings(holidaysOnPlan);
                        if (excludeHolidays) {
                            absenceScopeAccPlan = absenceScopeAccPlan.CutTimeStrings(holidays);
                        }
                        absenceScopeTimeStrings = absenceScopeAccPlan.ToTimeStringList(true);

                        TimeStringCol scope;
                        // Same as testing isHoliday. On a holiday with excluded holidays the scope
                        // keeps its breaks. Otherwise breaks are cut, and on ordinary days only
                        // the agreed breaks are.
                        if (excludeHolidays && isHoliday != false) {
                            scope = absenceScopeAccPlan.GetClone();
                        } else {
                            scope = isHoliday ? absenceScopeAccPlan.CutBreaks() : absenceScopeAccPlan.CutBreaks(agreedTime.GetBreaks());
                        }

                        absenceScope.Add(absenceRow, scope.ToTimeStringList(false));

                    }
                }
            }

            return absenceScope;
        }

        /// <summary>
        /// Rest of day absence should be counted before part day absences using its regular time first.
        /// </summary>
        /// <param name="absenceRows"></param>
        /// <returns></returns>
        private static DataRow[] getAbsenceRowsSortedRestOfDayFirst(DataRow[] absenceRows) {
            // Only the first rest-of-day row found moves to the front. Every other row keeps its
            // order, so [A, B(rest), C] becomes [B, A, C].
            DataRow restOfDayAbsence = findRestOfDayAbsence(absenceRows);

            if (restOfDayAbsence != null) {
                // A new array is built at the same length. The input array is returned unchanged
                // when no row is rest-of-day.
                DataRow[] rows = new DataRow[absenceRows.Length];
                rows[0] = restOfDayAbsence;
                int i = 1;
                foreach (DataRow absenceRow in absenceRows) {
                    if (absenceRow != restOfDayAbsence) {
                        rows[i++] = absenceRow;
                    }
                }
                return rows;
            } else {
                return absenceRows;
            }
        }

        private static DataRow findRestOfDayAbsence(DataRow[] absenceRows) {
            foreach (DataRow absenceRow in absenceRows) {
                if (IsRestOfDay(absenceRow)) {
                    return absenceRow;
                }
            }
            return null;
        }

        /// <summary>
        /// When around planned time, adjust absence time to planned time.
        /// If the absence does not cover the whole work day, breaks are added where needed.
        /// </summary>
        /// <param name="absenceRow"></param>
        /// <returns></returns>
        private static TimeStringCol adjustAbsenceTimeAccToPlanTime(TimeStringCol planned, TimeStringCol agreed, TimeStringCol absences, bool partTimeAbsence) {
            // Works on a clone so the caller's absence times stay as they are. Planned breaks
            // found with the agreed breaks are fitted between the absence's earliest start and
            // latest end, and are inserted only for absences that do not cover part of the time.
            TimeStringCol result = absences.GetClone();
            TimeStringCol agrBreaks = agreed.GetBreaks();
            TimeStringCol plnBreaks = planned.GetBreaks(agrBreaks);
            plnBreaks.Adjust(result.MinStartTime, result.MaxEndTime);
            if (!partTimeAbsence) {
                result.InsertBreaks(plnBreaks);
            }
            return result;
        }

        /// <summary>
        /// When around registered time: Adjust break on regular time to agreed time if absence (substitute) is counted before regular time
        /// </summary>
        /// <param name="returnScopeTS"></param>
        /// <returns></returns>
        private static TimeStringCol adjustAbsenceTimeAccToRegTime(TimeStringCol registered, TimeStringCol planned, TimeStringCol agreed, TimeStringCol absences, bool partTimeAbsence, ref TimeSpan partDayAbsenceBreakNeeded) {
            // The absence keeps only the time not already registered, unless partTimeAbsence asks
            // for it to be used as is.
            TimeStringCol result = partTimeAbsence ? absences.GetClone() : absences.CutTimeStrings(registered);
            TimeStringCol plnBreaks = planned.GetBreaks(agreed.GetBreaks());
            TimeStringCol regBreaks = registered.GetBreaks(plnBreaks);
            TimeSpan diff;
            // A needed break passed in from a rest-of-day absence takes priority. Otherwise the
            // shortfall is the planned break length minus the registered break length, so a
            // 30-minute plan break with 10 minutes registered gives 20 minutes.
            if (partDayAbsenceBreakNeeded >= TimeSpan.Zero) {
                diff = partDayAbsenceBreakNeeded;
            } else {
                diff = plnBreaks.Length - regBreaks.Length;
            }

            // Candidate breaks are taken from the absence at the planned break length, with those
            // already registered left out. If 30 minutes are found against a need of 20 minutes,
            // the 10-minute excess is passed to Shorten before the breaks are inserted.
            if (diff > TimeSpan.Zero) {
                result.SetBreakLength(plnBreaks.Length);
                plnBreaks = result.GetBreaks(plnBreaks);
                plnBreaks = plnBreaks.CutTimeStrings(regBreaks);
                if (plnBreaks.Length > diff) {
                    plnBreaks.Shorten(plnBreaks.Length - diff);
                }

                result.SetBreakLength(TimeSpan.Zero);
                result.InsertBreaks(plnBreaks);
            } else {
                result.SetBreakLength(TimeSpan.Zero);
            }

            // When the absence still has time, the break it has just absorbed is subtracted from
            // the need. When it is empty, the whole need is carried forward to the caller.
            if (result.Length > TimeSpan.Zero) {
                partDayAbsenceBreakNeeded = diff - result.BreakLength;
            } else {
                partDayAbsenceBreakNeeded = diff;
                result.SetBreakLength(TimeSpan.Zero);
            }

            return result;
        }


        public static IDictionary<DataRow, IList<string>> GetRegAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol regTime, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, out IList<string> absenceScopeTimeStrings) {
            return GetRegAbsenceScope(absenceRows, absenceReasons, date, regTime, plannedTime, agreedTime, isHoliday, holidayRow, out absenceScopeTimeStrings, false);
        }

        public static TimeStringCol GetRegAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol regTime, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow, bool onlyPartDay) {
            IList<string> absenceScopeTimeStrings;
            GetRegAbsenceScope(absenceRows, absenceReasons, date, regTime, plannedTime, agreedTime, isHoliday, holidayRow, out absenceScopeTimeStrings, onlyPartDay);
            return TimeStringCol.FromTimeStringList(absenceScopeTimeStrings);
        }

        public static TimeStringCol GetRegAbsenceScope(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, TimeStringCol regTime, TimeStringCol plannedTime, TimeStringCol agreedTime, bool isHoliday, DataRow holidayRow) {
            return GetRegAbsenceScope(absenceRows, absenceReasons, date, regTime, plannedTime, agreedTime, isHoliday, holidayRow, false);
        }

        public static DataRow[] FindDateCoveringRows(DataRow[] absenceRows, DateTime date) {
            IList<DataRow> rows = new List<DataRow>();
            foreach (DataRow absenceRow in absenceRows) {
                if (CoversTheDate(absenceRow, date)) {
                    rows.Add(absenceRow);
                }
            }
            // Rows are kept in input order, and the result is an empty array when none cover the
            // date.
            DataRow[] result = new DataRow[rows.Count];
            rows.CopyTo(result, 0);
            return result;
        }

        public static TimeStringCol GetTimeStringCol(DataRow[] absenceRows, DateTime date) {
            return GetTimeStringCol(absenceRows, date, null);
        }
        public static TimeStringCol GetTimeStringCol(DataRow[] absenceRows, DateTime date, DataRow exceptAbsenceRow) {
            IList<string> timeStrings = new List<string>();

            foreach (DataRow absenceRow in absenceRows) {
                // Each covering row adds its own time string for that date, apart from the
                // excepted row. GetAbsenceScope uses this to find what other absences have booked.
                if (absenceRow != exceptAbsenceRow && CoversTheDate(absenceRow, date)) {
                    timeStrings.Add(GetTimeString(absenceRow, date));
                }
            }

            return TimeStringCol.FromTimeStringList(timeStrings);
        }

        public static TimeStringCol GetWorkedTime(TimeStringCol plannedTime, IDictionary<DataRow, IList<string>> absenceScope, AbsenceReasons absenceReasons) {
            return getWorkedTime(plannedTime, absenceScope, absenceReasons);
        }
        public static TimeStringCol GetWorkedTime(TimeStringCol plannedTime, TimeStringCol regTime, IDictionary<DataRow, IList<string>> absenceScope, AbsenceReasons absenceReasons) {
            return getWorkedTime(plannedTime, regTime, absenceScope, absenceReasons);
        }

        private static TimeStringCol getWorkedTime(TimeStringCol plannedTime, IDictionary<DataRow, IList<string>> absenceScope, AbsenceReasons absenceReasons) {
            IList<string> timesToAdd = new List<string>();
            IList<string> timesToRemove = new List<string>();

            if (absenceScope != null && absenceScope.Count > 0) {
                IEnumerator<KeyValuePair<DataRow, IList<string>>> en = absenceScope.GetEnumerator();

                while (en.MoveNext()) {
                    KeyValuePair<DataRow, IList<string>> kv = en.Current;
                    DataRow absenceRow = kv.Key;
                    IList<string> times = en.Current.Value;

                    // Work-type absences add their scope to planned time. Non-work part-day or
                    // rest-of-day absences remove theirs.
                    if (!IsWorkRow(absenceRow, absenceReasons)) {
                        if (IsPartOfDay(absenceRow) || IsRestOfDay(absenceRow)) {
                            foreach (string time in times) {
                                timesToRemove.Add(time);
                            }
                        } else {
                            // A non-work full-day absence ends the loop at once with empty worked
                            // time, whatever other rows the map holds.
                            return new TimeStringCol(string.Empty);
                        }
                    } else {
                        foreach (string time in times) {
                            timesToAdd.Add(time);
                        }
                    }
                }
            }

            // All additions are joined to planned time before any removals are cut, so a range
            // both added and removed ends up removed.
            return plannedTime.Join(timesToAdd).CutTimeStrings(timesToRemove);
        }
        private static TimeStringCol getWorkedTime(TimeStringCol plannedTime, TimeStringCol regTime, IDictionary<DataRow, IList<string>> absenceScope, AbsenceReasons absenceReasons) {
            IList<string> timesToAdd = new List<string>();
            IList<string> timesToRemove = new List<string>();

            if (absenceScope != null && absenceScope.Count > 0) {
                IEnumerator<KeyValuePair<DataRow, IList<string>>> en = absenceScope.GetEnumerator();

                while (en.MoveNext()) {
                    KeyValuePair<DataRow, IList<string>> kv = en.Current;
                    DataRow absenceRow = kv.Key;
                    IList<string> times = en.Current.Value;

                    if (!IsWorkRow(absenceRow, absenceReasons)) {
                        if (IsPartOfDay(absenceRow) || IsRestOfDay(absenceRow)) {
                            foreach (string time in times) {
                                timesToRemove.Add(time);
                            }
                        } else {
                            // In the registered-time variant, a non-work full-day absence leaves
                            // registered time unchanged, and any time the other rows would add or
                            // remove is dropped.
                            return regTime;
                        }
                    } else {
                        foreach (string time in times) {
                            timesToAdd.Add(time);
                        }
                    }
                }
            }

            return regTime.Join(timesToAdd).CutTimeStrings(timesToRemove);
        }

        private static DataRow GetAbsenceReason(DataRow absenceRow, AbsenceReasons absenceReasons) {
            int reasonID = (int)absenceRow[REASON_ID_FIELD];
            // Rows.Find searches the reasons table's primary key and gives null for an unknown
            // REASON_ID. The reason predicates below all pass that row to AbsenceReasons.
            DataRow absenceReasonRow = absenceReasons.Rows.Find(reasonID);
            return absenceReasonRow;
        }

        /// <summary>
        /// if is work row, it should not cover the whole day
        /// </summary>
        /// <param name="absenceRow"></param>
        /// <returns></returns>
        public static bool IsWorkRow(DataRow absenceRow, AbsenceReasons absenceReasons) {
            DataRow absenceReasonRow = GetAbsenceReason(absenceRow, absenceReasons);
            return AbsenceReasons.IsWorkRow(absenceReasonRow);
        }

        public static bool IsWorkCostRow(DataRow absenceRow, AbsenceReasons absenceReasons) {
            DataRow absenceReasonRow = GetAbsenceReason(absenceRow, absenceReasons);
            return AbsenceReasons.IsWorkCostRow(absenceReasonRow);
        }

        public static bool ShouldRemoveTB(DataRow absenceRow, AbsenceReasons absenceReasons) {
            DataRow absenceReasonRow = GetAbsenceReason(absenceRow, absenceReasons);
            return AbsenceReasons.ShouldRemoveTB(absenceReasonRow);
        }

        public static bool ShouldHideInReports(DataRow absenceRow, AbsenceReasons absenceReasons) {
            DataRow absenceReasonRow = GetAbsenceReason(absenceRow, absenceReasons);
            return AbsenceReasons.ShouldHideInReports(absenceReasonRow);
        }

        private static bool ShouldExcludeHolidays(DataRow absenceRow, AbsenceReasons absenceReasons) {
            DataRow absenceReasonRow = GetAbsenceReason(absenceRow, absenceReasons);
            return AbsenceReasons.ShouldExcludeHolidays(absenceReasonRow);
        }

        public static TimeSpan CountAbsenceWorkCostTime(AbsenceReasons absenceReasons, IDictionary<DataRow, IList<string>> absenceScope) {
            TimeStringCol timeStringCol;
            return CountAbsenceWorkCostTime(absenceReasons, absenceScope, out timeStringCol);
        }
        public static TimeSpan CountAbsenceWorkCostTime(AbsenceReasons absenceReasons, IDictionary<DataRow, IList<string>> absenceScope, out TimeStringCol timeStringCol) {
            TimeSpan workCostTime = TimeSpan.Zero;
            // Stays null when no row is a work-cost row. Each matching row's times are added to
            // the total and joined into the collection.
            timeStringCol = null;

            if (absenceScope != null) {
                foreach (KeyValuePair<DataRow, IList<string>> kv in absenceScope) {
                    IList<string> times = kv.Value;
                    DataRow absenceRow = kv.Key;
                    if (IsWorkCostRow(absenceRow, absenceReasons)) {
                        workCostTime += TimeStringCol.CalculateTime(times);
                        timeStringCol = TimeStringCol.Join(timeStringCol, times);
                    }
                }
            }

            return workCostTime;
        }

        public static TimeSpan CountRemoveTBTime(AbsenceReasons absenceReasons, IDictionary<DataRow, IList<string>> absenceScope) {
            TimeSpan removeTBTime = TimeSpan.Zero;

            if (absenceScope != null) {
                foreach (KeyValuePair<DataRow, IList<string>> kv in absenceScope) {
                    IList<string> times = kv.Value;
                    DataRow absenceRow = kv.Key;
                    // Sums the scope time of every absence whose reason asks for TB removal, and
                    // gives zero for a null or empty map.
                    if (ShouldRemoveTB(absenceRow, absenceReasons)) {
                        removeTBTime += TimeStringCol.CalculateTime(times);
                    }
                }
            }

            return removeTBTime;
        }


        /// <summary>
        /// add rows from the older table, allows setting row old values
        /// </summary>
        /// <param name="source"></param>
        public void AddRowsFrom(Absences source) {
            if (source != null && source.Rows.Count > 0) {
                foreach (DataRow row in source.Rows) {
                    // Rows whose ID already exists here are skipped, so existing rows are not
                    // overwritten. Copies keep the source ID because ItemArray includes it.
                    int id = (int)row[ID_FIELD];
                    if (Rows.Find(id) == null) {
                        DataRow newRow = Rows.Add(row.ItemArray);
                        // AcceptChanges marks each copied row Unchanged, so it counts as already
                        // stored rather than as a new insert.
                        newRow.AcceptChanges();
                    }
                }
            }
        }

        public DateTime FindMinDateFrom(DataRowVersion rowVersion) {
            DateTime minDateFrom = DateTime.MaxValue;

            foreach (DataRow row in Rows) {
                // Added rows have no Original version, so the Current version is read for them
                // whatever rowVersion was requested.
                DataRowVersion version = row.RowState == DataRowState.Added ? DataRowVersion.Current : rowVersion;
                DateTime dateFrom = (DateTime)row[DATE_FROM_FIELD, version];

                if (dateFrom < minDateFrom) {
                    minDateFrom = dateFrom;
                }
            }
            // An empty table returns DateTime.MaxValue.Date. Otherwise the earliest start, without
            // its time, is returned.
            return minDateFrom.Date;
        }

        public DataRow[] FindAbsences(int employeeID, DateTime startDate, DateTime endDate, DataRow exceptAbsenceRow, string reasonIDString) {
            string filter = GetFindPeriodAbsencesFilter(employeeID, startDate, endDate, exceptAbsenceRow);
            // reasonIDString is put verbatim inside IN (...), so "1,4,7" becomes REASON_ID IN
            // (1,4,7) on top of the period filter.
            filter = string.Format("{0} AND {1} IN ({2})", filter, REASON_ID_FIELD, reasonIDString);

            return Select(filter);
        }
    }
}
