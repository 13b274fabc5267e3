/*
 * Computes and stores per-employee time bank balances, as ordinary hours plus separate "more time"
 * hours. CalculateTimeBank takes saved daily rows as given and recalculates only the gaps between
 * them. The recalculation chain loads agreed times, work and registered plans, absences and manual
 * pay. It splits each day into pay periods and sums their time bank hours. Results are saved as
 * comma-separated minute lists or returned as a detail list. The fields planNoHolidays, absences,
 * employeeRec and holidayCells are set during each recalculation, because the isWorkDay and
 * isHoliday callbacks given to AbsenceSystem.UpdatePayPlans read them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using static JALLEVIO.BRARALIX.Common.Configuration;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Systemskiket som håller reda på salden i tidbanken.
	/// </summary>
	public class TimeBankSystem
	{
		/// <summary>
		/// Raised once per employee plan row and day in the daily loop, with the whole recalculated
		/// range and the day just finished, so a caller can follow progress.
		/// </summary>
		public delegate void DateCalculatedEventHandler(object sender, DateTime startDate, DateTime endDate, DateTime date);
        /// <summary>
        /// Null while nobody subscribes, which is why it is checked before being raised.
        /// </summary>
        public event DateCalculatedEventHandler DateCalculated;

        /// <summary>
        /// Data layer that reads, writes and deletes stored time bank rows; every public read,
        /// update and delete here passes straight through to it.
        /// </summary>
        TimeBankData data = new TimeBankData();
        /// <summary>
        /// Collaborating systems are created once per instance and reused by every calculation on
        /// it.
        /// </summary>
        EmployeeSystem employeeSystem = new EmployeeSystem();
        AbsenceSystem absenceSystem = new AbsenceSystem();
        WorkPlanSystem workPlanSystem = new WorkPlanSystem();
        RegPlanSystem regPlanSystem = new RegPlanSystem();
        AgreementSystem agreementSystem = new AgreementSystem();
        SalarySystem salarySystem = new SalarySystem();

        /// <summary>
        /// Plan without holidays from the latest recalculation. It is null until one has run, and
        /// isWorkDay, isHoliday and readExtraPlan all dereference it.
        /// </summary>
        Plan planNoHolidays = null;
        /// <summary>
        /// Holiday cells from the latest recalculation, keyed by
        /// CommonFunctions.GetKey(countryCode, dateStr), with the holiday DataRow as the value.
        /// </summary>
        Hashtable holidayCells = null;
		/// <summary>
		/// Absences from the latest recalculation; readExtraPlan passes them on when it reads a
		/// plan outside the loaded range.
		/// </summary>
		Absences absences = null;
        /// <summary>
        /// Employee of the latest recalculation, needed by readExtraPlan to read further plans.
        /// </summary>
        EmployeeRecord employeeRec;
        /// <summary>
        /// Created lazily, holding one extra plan per employee ID; an entry is replaced when a date
        /// outside its range is requested.
        /// </summary>
        Hashtable extraReadPlans = null;

        #region public methods

		/// <summary>
		/// Returns the minimum and maximum date for the time bank
		/// periods.
		/// </summary>
		public void GetTimeBankPeriods(out DateTime startDate, out DateTime endDate)
		{
			// Both bounds are filled by the data layer as out parameters.
			data.GetTimeBankPeriods(out startDate, out endDate);
		}

		/// <summary>
		/// Gets the saved time bank from the database.
		/// </summary>
		public TimeBank GetSavedTimeBank(int employeeID, DateTime startDate, DateTime endDate)
		{
			// The returned table has DATE, MINUTES and MORE_TIME_MIN columns, and
			// CalculateTimeBank reads these for each stored day.
			return data.GetTimeBank(employeeID, startDate, endDate);
		}

		/// <summary>
		/// Updates an existing timebank in the database.
		/// </summary>
		public void UpdateTimeBank(TimeBank timeBank)
		{
			data.UpdateTimeBank(timeBank);
		}

        /// <summary>
        /// Uppdaterar tidsaldot med de angivna värdena.
        /// Funktionen räknar inte ut helgdagar, det får anroparen
        /// se till att göra om det behövs.
        /// </summary>
        protected void UpdateTimeBank(int employeeID, DateTime startDate, string values,
            string moreTimeValues)
        {
            // values and moreTimeValues hold one integer minute count per consecutive day starting
            // at startDate, comma-separated, as built by appendAsMinutes.
            data.UpdateTimeBank(employeeID, startDate, values, moreTimeValues);
        }


        /// <summary>
        /// Deletes an employees time bank between the passed dates.
        /// </summary>
        public void DeleteTimeBank(int employeeID, DateTime startDate, DateTime endDate)
        {
            // Runs outside any caller transaction.
            data.DeleteTimeBank(employeeID, startDate, endDate, null);
        }

        /// <summary>
        /// Deletes an employees time bank between the passed dates.
        /// </summary>
        public void DeleteTimeBank(IEnumerator<int> employeeIDs, DateTime startDate,
                                   DateTime endDate)
        {
            // Same batching as the transactional overload, with no transaction.
            DeleteTimeBank(employeeIDs, startDate, endDate, null);
        }

        /// <summary>
        /// Ta bort tb för alla de angivna employees som finns i listan.
        /// </summary>
        public void DeleteTimeBank(IEnumerator<int> employeeIDs,
            DateTime startDate, DateTime endDate, SqlTransaction trans)
        {
            // IDs are joined with commas and sent in batches; with five-digit IDs each entry takes
            // six characters, so one batch holds roughly 650 IDs.
            StringBuilder sb = new StringBuilder();
            // Reset lets an enumerator that was already consumed be read again. An enumerator from
            // an iterator method throws NotSupportedException at this point.
            employeeIDs.Reset();
            while (employeeIDs.MoveNext())
            {
                if (sb.Length > 0)
                    sb.Append(",");
                sb.Append(employeeIDs.Current);
                // The length is checked after appending, so a batch can exceed 3900 characters by
                // up to one ID.
                if (sb.Length > 3900)
                {
                    data.DeleteTimeBankMultipleEmployees(sb.ToString(), startDate,
                        endDate, trans);
                    // A fresh builder has length 0, so the next batch does not start with a comma.
                    sb = new StringBuilder();
                }
            }
            // Sends the final partial batch; an empty enumerator leads to no data call at all.
            if (sb.Length > 0)
            {
                data.DeleteTimeBankMultipleEmployees(sb.ToString(), startDate,
                    endDate, trans);
            }
        }

        /// <summary>
        /// Ta bort tb för alla de angivna perioderna som finns i listan.
        /// </summary>
        public void DeleteTimeBank(IEnumerator<DatePeriod> periods, SqlTransaction trans)
        {
            // Periods are batched the same way as employee IDs, with the same 3900-character limit
            // and the same Reset requirement.
            StringBuilder sb = new StringBuilder();
            periods.Reset();
            while (periods.MoveNext())
            {
                if (sb.Length > 0)
                    sb.Append(",");
                DatePeriod dp = periods.Current;
                // A single-day period is written as one date; longer periods use
                // DatePeriod.ToString with the date format and a space as separator.
                if (dp.StartDate == periods.Current.EndDate)
                    sb.Append(periods.Current.StartDate.ToString("yyyy-MM-dd"));
                else
                    sb.Append(periods.Current.ToString("yyyy-MM-dd", " "));
                // Flushes once the list passes 3900 characters, then starts an empty builder.
                if (sb.Length > 3900)
                {
                    data.DeleteTimeBankMultiplePeriods(sb.ToString(), trans);
                    sb = new StringBuilder();
                }
            }
            if (sb.Length > 0)
            {
                data.DeleteTimeBankMultiplePeriods(sb.ToString(), trans);
            }
        }

        /// <summary>
        /// Räknar, kalkylerar och returnerar det aktuella
        /// tidsaldot för den anställde fram till dagens datum.
        /// </summary>
        /// <param name="employeeID">ID för anställd vars tidsaldo ska räknas ut</param>
        public TimeBankRec CalculateTimeBank(int employeeID, AbsenceReasons absenceReasons,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs,
            FlexRuleSetEditions flexRuleSetEditions)
        {
            // Calculates up to today.
            return CalculateTimeBank(employeeID, absenceReasons, ruleSetEditions, ruleDefs,
                flexRuleSetEditions, DateTime.Today);
        }

        /// <summary>
        /// Räknar, kalkylerar och returnerar det aktuella
        /// tidsaldot för den anställde fram till det angivna datumet.
        /// </summary>
        /// <param name="employeeID">ID för anställd vars tidsaldo ska räknas ut</param>
        public TimeBankRec CalculateTimeBank(int employeeID, AbsenceReasons absenceReasons,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs,
            FlexRuleSetEditions flexRuleSetEditions, DateTime endDate)
        {
            // DateTime.MinValue as start is clamped to the employee's start date further down, so
            // the whole employment up to endDate is covered.
            return CalculateTimeBank(employeeID, absenceReasons, ruleSetEditions, ruleDefs,
                flexRuleSetEditions, DateTime.MinValue, endDate);
        }

        /// <summary>
        /// Räknar, kalkylerar och returnerar det aktuella
        /// tidsaldot för den anställde mellan de angivna datumen.
        /// </summary>
        /// <param name="employeeID">ID för anställd vars tidsaldo ska räknas ut</param>
        public TimeBankRec CalculateTimeBank(int employeeID, AbsenceReasons absenceReasons,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs,
            FlexRuleSetEditions flexRuleSetEditions, DateTime startDate, DateTime endDate)
        {
            // Only the first matching employee row is used. No match throws ApplicationException
            // before any calculation starts.
            Employees empls = employeeSystem.GetEmployees(employeeID);
            if (empls.Rows.Count > 0)
            {
                return CalculateTimeBank(new EmployeeRecord(empls.Rows[0]),
                    absenceReasons, ruleSetEditions, ruleDefs, flexRuleSetEditions,
                    startDate, endDate);
            }
            else
                throw new ApplicationException("Employee not found");
        }

        /// <summary>
        /// Leaves returnTimeBankTable false, so the result carries no table.
        /// </summary>
        public TimeBankRec CalculateTimeBank(EmployeeRecord employeeRec,
            AbsenceReasons absenceReasons, RuleSetEditions ruleSetEditions,
            RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            DateTime startDate, DateTime endDate)
        {
            return CalculateTimeBank(employeeRec, absenceReasons, ruleSetEditions, ruleDefs,
                flexRuleSetEditions, startDate, endDate, false);
        }

        /// <summary>
        /// Clamps the range to the employment, then reads saved rows and treats each row with a
        /// non-null MORE_TIME_MIN as a finished day. Any gap before such a day is recalculated, and
        /// the tail after the last one is recalculated too. For days 1–10 with stored days 4 and 5,
        /// days 1–3 are recalculated, days 4 and 5 are read from storage, and days 6–10 are
        /// recalculated.
        /// </summary>
        public TimeBankRec CalculateTimeBank(EmployeeRecord employeeRec,
            AbsenceReasons absenceReasons, RuleSetEditions ruleSetEditions,
            RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            DateTime startDate, DateTime endDate, bool returnTimeBankTable)
		{
            // Clamping both ends keeps recalculation inside the employment period.
            if (startDate < employeeRec.StartDate)
                startDate = employeeRec.StartDate;
            if (endDate > employeeRec.EndDate)
                endDate = employeeRec.EndDate;

            // After clamping the range may be empty, for example when the employee ends before the
            // requested start; a zero balance is then returned without touching storage.
            if (startDate > endDate)
            {
                return new TimeBankRec(0, 0, startDate, endDate);
            }

            // Clears the generated period holidays held by HolidaySystem before any plan is read
            // for this calculation.
            HolidaySystem.ClearGeneratedPeriodHolidays();

            TimeBank tb_t = GetSavedTimeBank(employeeRec.EmployeeID, startDate, endDate);
            // When the table is requested, the saved table itself is passed by ref, so
            // recalculated days get their MINUTES and MORE_TIME_MIN written into it. Otherwise it
            // stays null and no table rows are written.
            TimeBank tb_new = returnTimeBankTable ? tb_t : null;
            Absences absences = null;
            double tb = 0;
            double more_tb = 0;
            DateTime prevDate = startDate;
            DateTime prev = startDate.AddDays(-1);
            // With a returned table, a copy is enumerated. Rows added to the returned table during
            // recalculation therefore do not change the collection being looped over.
            DataTable dt = returnTimeBankTable ? tb_t.Copy() : tb_t;
            foreach (DataRow dr in dt.Rows)
            {
                // Rows whose MORE_TIME_MIN is null are not counted as stored, so their day ends up
                // inside a recalculated gap.
                if (dr["MORE_TIME_MIN"] != DBNull.Value)
                {
                    DateTime current = (DateTime)dr["DATE"];
                    // Rows are taken in table order. A gap is only recalculated when the stored
                    // day lies beyond the day after the previous stored one.
                    if (current > prevDate)
                    {
                        // Absences are loaded from startDate on first need and reused for every
                        // later gap and for the tail.
                        if (absences == null)
                            absences = absenceSystem.GetEmployeeAbsences(employeeRec.EmployeeID,
                                startDate);
                        TimeBankRec t = recalculateTimeBank(employeeRec, absences, absenceReasons,
                            prevDate, current.AddDays(-1),
                            ruleSetEditions, ruleDefs, flexRuleSetEditions, ref tb_new);
                        tb += t.Value;
                        more_tb += t.MoreTimeValue;
                    }
                    // Stored minutes become hours; the casts require both columns to hold Int32
                    // values.
                    tb += (int)dr["MINUTES"] / 60.0;
                    more_tb += (int)dr["MORE_TIME_MIN"] / 60.0;
                    // prev remembers the last stored day, and prevDate is where the next gap would
                    // start.
                    prev = current;
                    prevDate = current.AddDays(1);
                }
            }
            // With no stored rows, prev is still the day before startDate, so the whole range is
            // recalculated here.
            if (prev < endDate)
            {
                if (absences == null)
                    absences = absenceSystem.GetEmployeeAbsences(employeeRec.EmployeeID,
                        startDate);
                TimeBankRec t = recalculateTimeBank(employeeRec, absences, absenceReasons,
                    prev.AddDays(1), endDate,
                    ruleSetEditions, ruleDefs, flexRuleSetEditions, ref tb_new);
                tb += t.Value;
                more_tb += t.MoreTimeValue;
            }

            // The table is null unless returnTimeBankTable was set.
            return new TimeBankRec(tb, more_tb, startDate, endDate, tb_new);
        }

        /// <summary>
        /// Räkna ut de förändringar som gjorts (eller som ska göras) i tidbanken för
        /// den angivna perioden. Inga förändringar sparas.
		/// </summary>
        public TimeBankRec RecalculateTimebank(EmployeeRecord employeeRec, AbsenceReasons absenceReasons,
            DateTime startDate, DateTime endDate,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            Countries countries, Departments departments,
            ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs,
            bool calculateAsPlanned, out IList<RegDaySpec> regDaySpecList)
        {
            // The list is always non-null. This makes the inner calculation build pay details and
            // skip saving, so this method stores nothing.
            regDaySpecList = new List<RegDaySpec>();

            if (startDate < employeeRec.StartDate)
                startDate = employeeRec.StartDate;
            if (endDate > employeeRec.EndDate)
                endDate = employeeRec.EndDate;

            if (startDate > endDate)
            {
                return new TimeBankRec(0, 0, startDate, endDate);
            }

            // Absences are read from the clamped startDate.
            Absences absences = absenceSystem.GetEmployeeAbsences(employeeRec.EmployeeID,
                startDate);

            // No table is passed, so no table rows are filled.
            TimeBank tb_t = null;
            return recalculateTimeBank(employeeRec, absences, absenceReasons,
                startDate, endDate, ruleSetEditions, ruleDefs, flexRuleSetEditions,
                countries, departments, extraPaySetEditions, extraPayDefs, calculateAsPlanned,
                ref regDaySpecList, ref tb_t);
		}

        /// <summary>
        /// Passes a null detail list, which makes the inner calculation save its results. Null
        /// countries, departments and extra-pay data skip extra pay entirely, and
        /// calculateAsPlanned is false.
        /// </summary>
        private TimeBankRec recalculateTimeBank(EmployeeRecord employeeRec, Absences absences,
            AbsenceReasons absenceReasons, DateTime startDate, DateTime endDate,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            ref TimeBank timeBankTable)
        {
            // Must stay null; a non-null list would suppress saving in the inner calculation.
            IList<RegDaySpec> regDaySpecList = null;
            return recalculateTimeBank(employeeRec, absences, absenceReasons,
                startDate, endDate, ruleSetEditions, ruleDefs, flexRuleSetEditions,
                null, null, null, null, false, ref regDaySpecList, ref timeBankTable);
        }

        /// <summary>
        /// Loads every input the daily calculation needs, stores the state the callbacks read,
        /// updates absence pay plans and then runs the daily calculation.
        /// </summary>
        private TimeBankRec recalculateTimeBank(EmployeeRecord employeeRec, Absences absences,
            AbsenceReasons absenceReasons, DateTime startDate, DateTime endDate,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            Countries countries, Departments departments,
            ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs,
            bool calculateAsPlanned, ref IList<RegDaySpec> regDaySpecList,
            ref TimeBank timeBankTable)
        {
            Plan agreedPlan;
            Plan planNoHolidays;
            RegDetails regPlanChanges;
            Hashtable editedCells;

            // Copies are passed by ref because GetEmplAgreedTimes may adjust them; startDate and
            // endDate stay as given for the daily calculation.
            DateTime origin = startDate;
            DateTime end = endDate;

            IList<AgreedTime> agreedTimes = agreementSystem.GetEmplAgreedTimes(employeeRec,
                ref origin, ref end);
            // Plans, registered plans and manual pay are read one day beyond each end of that
            // range.
            origin = origin.AddDays(-1);
            end = end.AddDays(1);
            Plan agreedPlanNoHolidays;
            Hashtable holidayCells;
            // One call yields the work plan, the agreed plan with and without holidays, the plan
            // without holidays and the holiday cells.
            Plan wplan = workPlanSystem.ReadFinalPlan(employeeRec, absences, origin, end,
                out agreedPlanNoHolidays, out agreedPlan, out planNoHolidays, out holidayCells);

            Plan rplan;
            // As planned: the registered plan is the work plan with absences cleared, with no
            // registration changes and no edited cells, so each day counts as worked exactly as
            // planned.
            if (calculateAsPlanned)
            {
                rplan = wplan.Copy();
                rplan.ClearAbsences(absences);
                regPlanChanges = new RegDetails();
                editedCells = new Hashtable();
            }
            else
            {
                // Otherwise the registered plan is built from the work plan, with registration
                // changes and the edited cells that later bypass flex rules.
                rplan = regPlanSystem.ReadFinalRegPlan(wplan, employeeRec.EmployeeID,
                    origin, end, out regPlanChanges, out editedCells);
            }

            ManualPay manualPay = salarySystem.GetManualPay(employeeRec.EmployeeID,
                origin, end);

            // These fields must be set before UpdatePayPlans, because the isWorkDay and isHoliday
            // callbacks it receives read them.
            this.planNoHolidays = planNoHolidays;
            this.absences = absences;
            this.employeeRec = employeeRec;
            this.holidayCells = holidayCells;

            // Update absences using holidays as planning information instead of agreed time
            absenceSystem.UpdatePayPlans(absences, absenceReasons, origin, end,
                isWorkDay, isHoliday);

            // Keyed by date string; the extra-pay step casts each entry to
            // List<CalcAgreedWorkedTime>.
            Hashtable emplCalculatedAgreedWorkedTimes = agreementSystem.CalculateEmplAgreedWorkedTimes(
                employeeRec.EmployeeID, rplan, agreedPlanNoHolidays,
                absences, absenceReasons, holidayCells);

            // Hands the loaded inputs to the daily calculation, which computes and stores the
            // balance.
            return recalculateTimeBank(employeeRec,
                startDate, endDate, agreedPlan, agreedPlanNoHolidays,
                wplan, rplan, regPlanChanges,
                absences, absenceReasons, holidayCells, editedCells,
                ruleSetEditions, ruleDefs, flexRuleSetEditions,
                agreedTimes, emplCalculatedAgreedWorkedTimes,
                manualPay, countries, departments, extraPaySetEditions, extraPayDefs,
                ref regDaySpecList, ref timeBankTable);
        }

        /// <summary>
        /// Räknar ut, utifrån givna parametrar, bl a schema och avtalad
        /// arbetstid, och returnerar tidbankssaldot för de angivna datumen.
        /// Sparar tidbanken i databasen.
        /// </summary>
        private TimeBankRec recalculateTimeBank(EmployeeRecord employeeRec, DateTime startDate,
            DateTime endDate, Plan agreedPlan, Plan agreedPlanNoHolidays,
            Plan workPlan, Plan regPlan, RegDetails regPlanChanges,
            Absences absences, AbsenceReasons absenceReasons, Hashtable holidayCells,
            Hashtable editedCells,
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
            IList<AgreedTime> agreedTimes, Hashtable emplCalculatedAgreedWorkedTimes,
            ManualPay manualPay, 
            Countries countries, Departments departments,
            ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs,
            ref IList<RegDaySpec> regDaySpecList, ref TimeBank timeBankTable)
		{
            // For each registered plan row of the employee and each day, builds pay periods and
            // turns them into time bank and more-time hours. Results are summed per day across
            // rows, optionally written into the table or the detail list, and saved in minute
            // chunks when no detail list is requested.
            RuleSetSystem ruleSetSystem = new RuleSetSystem();

            int employeeID = employeeRec.EmployeeID;
            // An employee can have several plan rows, for example one per department; their hours
            // for the same day add up in the per-day arrays.
            DataRow[] rows = regPlan.FindEmployeeRows(employeeID);
            // Inclusive day count: a start and end three days apart give 4 slots.
            int count = endDate.Subtract(startDate).Days + 1;
            double[] calculatedHours = new double[count];
            double[] calculatedOtHours = new double[count];
            // One flag both turns on pay amounts and detail output and turns off saving to
            // storage.
            bool returnRegDaySpecList = regDaySpecList != null;
            foreach (DataRow row in rows)
            {
                int planID = (int)row["PLAN_ID"];
                int depID = (int)row["DEP_ID"];
                string countryCode = (string)row["COUNTRY_CODE"];

                DateTime emplBirthDate = DataHelper.ToDateTime(
                    row["EMPLOYEE_BIRTH_DATE"], DateTime.MinValue);
                DateTime emplEndDate = DataHelper.ToDateTime(
                    row["EMPLOYEE_END_DATE"], DateTime.MaxValue);
                int municipalityID = DataHelper.ToInt(
                    row["EMPLOYEE_MUNICIPALITY_ID"], -1);

                // A local SalarySystem hides the field of the same name, and salaries are read
                // again for every plan row.
                SalarySystem salarySystem = new SalarySystem();
                Salaries empSalaries = salarySystem.GetEmployeeSalaries(employeeID, true);

                // Finds the rows matching this registered plan row in the agreed no-holiday plan
                // and in the work plan.
                Plan.GetPlanRow(agreedPlanNoHolidays, row, out DataRow agreedPlanNoHolidaysRow);
                Plan.GetPlanRow(workPlan, row, out DataRow workPlanRow);

                // Recalculate agreed times based on first workday pay exceptions. This exceptions may add daily hours before
                // actual pay is worked due to bonus pay.
                DataRow[] salaryRows = empSalaries.GetRows(startDate, endDate);
                // Each salary row with a rule set applies its day and week rules to agreedTimes.
                // The list is passed by ref, so changes carry over to later salary rows and plan
                // rows.
                foreach (DataRow salaryRow in salaryRows)
                {
                    DateTime salaryDateFrom = DataHelper.ToDateTime(salaryRow["SALARY_DATE_FROM"]);
                    DateTime salaryDateTo = DataHelper.ToDateTime(salaryRow["SALARY_DATE_TO"], DateTime.MaxValue);
                    int ruleSetID = DataHelper.ToInt(salaryRow["RULE_SET_ID"], -1);
                    if (ruleSetID != -1)
                    {
                        ruleSetSystem.ApplyDayWeekRules(ruleSetEditions, ruleDefs, ruleSetID,
                            salaryDateFrom, salaryDateTo, ref agreedTimes);
                    }
                }
                // The agreed time current at startDate is used for every day's cost move
                // adjustment.
                AgreedTime currentAgreedTime = AgreedTime.FindCurrent(startDate, agreedTimes);


                // Absence rows cover the whole registered plan range, not just startDate to
                // endDate.
                DataRow[] absenceRows = absences.FindDateAbsences(employeeID,
                    regPlan.StartDate, regPlan.EndDate, null);

                // Week balances are keyed by date; dates without an entry count as zero below.
                salarySystem.GetWeekBalance(agreedTimes, agreedPlanNoHolidaysRow, workPlanRow,
                    row, holidayCells, absenceRows,
                    absenceReasons, emplCalculatedAgreedWorkedTimes,
                    out IDictionary<DateTime, TimeSpan> weekBalances,
                    out IDictionary<DateTime, TimeSpan> weekBalanceWorkedTimes);

                for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
                {
                    // Slot in the per-day arrays; the first day is 0.
                    int index = date.Subtract(startDate).Days;

                    // compare plan with registrated time string
                    string dateStr = date.ToString("yyyy-MM-dd");

                    // The planned time string comes from the work plan, and the registered string
                    // comes from this row's date column.
                    string plannedTimes = Plan.GetPlanRowValue(workPlan, row, dateStr);

                    string regStr = DataHelper.ToString(row[dateStr]);

                    string agreedTimesNoHolidaysStr
                        = Plan.GetPlanRowValue(agreedPlanNoHolidays, row, dateStr);
                    string agreedTimesOrigStr = Plan.GetPlanRowValue(agreedPlan, row, dateStr);
                    string cellKey = CommonFunctions.GetKey(planID, dateStr);
                    // Manually edited cells are later excluded from flex rule adjustment.
                    bool isEditedCell = editedCells.ContainsKey(cellKey);

                    TimeStringCol agreedTimesNoHolidays = new TimeStringCol(agreedTimesNoHolidaysStr);
                    double agreedTimeHours
                        = TimeStringCol.CalculateTime(agreedTimesOrigStr).TotalHours;
                    // Agreed hours without holidays; this is the amount subtracted from normal
                    // hours at the end of the day's calculation.
                    double agrTimeHrs = agreedTimesNoHolidays.Length.TotalHours;
                    TimeStringCol plannedTimeStrings = new TimeStringCol(plannedTimes);
                    TimeStringCol workedTimeStrings = new TimeStringCol(regStr);
                    TimeStringCol absenceTimes = null;
                    IList<PayPeriod> payPeriods = null;

                    // create a key string to use when reading holiday from hashtable
                    string key = CommonFunctions.GetKey(countryCode, dateStr);
                    DataRow holiday = null;
                    // Holidays are matched by the row's country code and the date.
                    bool isHoliday = holidayCells.Contains(key);
                    if (isHoliday)
                        holiday = (DataRow)holidayCells[key];

                    decimal defaultHourlySats = 0;
                    // The flex add-to-time-bank value for the employee, department and day feeds
                    // the salary info.
                    FlexRuleAddToTBValues addToTimebank
                        = regPlanChanges.GetAddToTimebankValue(employeeID, depID, date);
                    // The default hourly rate stays 0 unless salary info is found for the date.
                    if (salarySystem.GetDateSalaryInfo(empSalaries, date, ruleSetEditions, ruleDefs,
                        flexRuleSetEditions, addToTimebank, out SalaryInfo salaryInfo))
                    {
                        defaultHourlySats = salaryInfo.ExtraPayHourlySats;
                    }

                    double hoursToTimebank = 0;
                    double hoursNormalTB = 0;
                    double workTime = 0;
                    double moreTimeHoursToTimebank = 0;
                    double totalPaidHours = 0;
                    double normalHours = 0;
                    TimeStringCol paidTime = null;
                    TimeSpan paidTimeLength = TimeSpan.Zero;
                    // Both flags are read from the salary info for this date.
                    bool shouldUseTimebank = salaryInfo.ShouldUseTimebank(date);
                    bool shouldUseMoreTime = salaryInfo.ShouldUseMoreTime(date);
                    IDictionary<DataRow, IList<string>> modifiedWorkedTimes = null;
                    // Without time bank, more time or a detail list, the pay period breakdown is
                    // skipped and every day value stays zero.
                    if (shouldUseTimebank || shouldUseMoreTime || returnRegDaySpecList)
                    {
                        // Lägg till eller ta bort extra tid på dagen enligt flexlönereglerna
                        string workTimeStr = regStr;
                        int flexRuleSetID = salaryInfo.FlexRuleSetID;
                        TimeSpan flexDifferenceTime = TimeSpan.Zero;
                        // The flex rule only runs on cells that were not edited and only when a
                        // flex rule set exists. Its adjusted string replaces regStr for pay
                        // splitting.
                        if (!isEditedCell && salaryInfo.FlexRuleSetID != -1)
                        {
                            salaryInfo.AdjustTimeAccFlexRule(plannedTimes, regStr, date,
                                out workTimeStr, out flexDifferenceTime);
                        }

                        // Missing week balance entries count as zero.
                        TimeSpan addWeekBalance = weekBalances.ContainsKey(date) ?
                            weekBalances[date] : TimeSpan.Zero;
                        TimeSpan addWeekBalanceWorkedTimes = weekBalanceWorkedTimes.ContainsKey(date) ?
                            weekBalanceWorkedTimes[date] : TimeSpan.Zero;

                        // Collects this day's absence rows for scope calculation and pay
                        // splitting.
                        absences.IsAbsenceCell(
                            employeeID, dateStr, out DataRow[] absenceDayRows);

                        // Justera för överlapp mellan registrerad och planerad
                        TimeStringCol absenceScopes = Absences.GetRegAbsenceScope(absenceDayRows,
                            absenceReasons, date, workedTimeStrings, plannedTimeStrings,
                            agreedTimesNoHolidays, isHoliday, holiday);
                        // When the registered time is valid, absence scopes are joined into it;
                        // the result feeds only the detail record.
                        if (workedTimeStrings.IsValid)
                            absenceTimes = workedTimeStrings.Join(absenceScopes);
                        else
                            absenceTimes = workedTimeStrings;

                        // Days after the employee's end date get no split pay periods, only the
                        // manual ones added next.
                        if (emplEndDate >= date)
                        {
                            string agreedTimesStr = agreedTimesNoHolidaysStr;
                            string plannedTimesStr = plannedTimes;
                            string regTimesStr = workTimeStr;
                            // Copies go in by ref so cost-move adjustments do not change the
                            // original strings kept for the detail record.
                            salarySystem.AdjustCostMoveHours(currentAgreedTime, date,
                                agreedPlanNoHolidaysRow, workPlanRow, row, holidayCells, absenceRows,
                                absenceReasons,
                                ref agreedTimesStr, ref plannedTimesStr, ref regTimesStr);
                            IList<PayPeriod> periods = salarySystem.SplitPayHours(
                                regTimesStr, plannedTimesStr, agreedTimesStr,
                                date, salaryInfo, holiday,
                                addWeekBalance, addWeekBalanceWorkedTimes, absenceDayRows,
                                absenceReasons, out modifiedWorkedTimes);
                            payPeriods = periods;
                        }
                        else
                        {
                            payPeriods = new List<PayPeriod>();
                        }

                        // Manual pay periods for the day are appended to whatever list exists.
                        salarySystem.AddManualPayPeriods(ref payPeriods, employeeID,
                            countryCode, depID, date, manualPay);

                        foreach (PayPeriod period in payPeriods)
                        {
                            TimeSpan length = period.GetPeriodLength();
                            double tmp = 0;

                            // Normal time and absence count toward normal hours.
                            // Saved remaining vacation contributes nothing. Every other type adds
                            // its own time bank hours.
                            if (period.Type == PayPeriodTypes.Normal ||
                                period.Type == PayPeriodTypes.Absence)
                            {
                                // Normal and absence lengths are collected and only settled
                                // against agreed time after the loop.
                                hoursNormalTB += length.TotalHours;
                            }
                            else if (period.Type != PayPeriodTypes.SemesterKvarFinnsSparad)
                            {
                                // Every other type except saved remaining vacation contributes its
                                // own time bank hours.
                                tmp = period.CalculateTimeBankHours();
                                // Periods not added to the bank count as work time. With
                                // Options.FullNormalTime their length is also taken back from
                                // normal hours, except MoreTime periods and ShiftRole periods
                                // marked IsOtherSum.
                                if (!period.AddToTimebank)
                                {
                                    workTime += length.TotalHours;
                                    if (Options.FullNormalTime && period.Type != PayPeriodTypes.MoreTime)
                                    {
                                        if (period.Type != PayPeriodTypes.ShiftRole || !period.IsOtherSum)
                                            hoursNormalTB -= length.TotalHours;
                                    }
                                }
                            }
                            // Rounded to whole minutes per period before summing; normal, absence
                            // and saved-vacation periods add 0 here.
                            tmp = CommonFunctions.TimeHoursRoundToMinutes(tmp);
                            hoursToTimebank += tmp;

                            // More-time hours use the full period length, independent of
                            // CalculateTimeBankHours.
                            if (period.Type == PayPeriodTypes.MoreTime)
                                moreTimeHoursToTimebank += length.TotalHours;
                            if (returnRegDaySpecList)
                            {
                                // Pay = tariff × hours + PlusPeriodPay; a tariff of 150 for 2
                                // hours with no plus gives 300. totalPaidHours accumulates these
                                // pay amounts.
                                double payPeriodPay = (double)period.ApplyTariff(defaultHourlySats);
                                double periodPay = (double)payPeriodPay * length.TotalHours
                                    + period.PlusPeriodPay;
                                period.CalculatedSalary = periodPay;
                                totalPaidHours += periodPay;

                                // Only periods with positive pay contribute their times to the
                                // paid string and length.
                                if (period.CalculatedSalary > 0)
                                {
                                    paidTime = TimeStringCol.Join(paidTime,
                                        period.TimePeriods);
                                    paidTimeLength += length;
                                }

                                // Pay from normal periods and from manual normal periods feeds
                                // extra pays that use original pay.
                                if (period.Type == PayPeriodTypes.Normal ||
                                    (period.Type == PayPeriodTypes.Manual &&
                                    period.ManualType == ManualPayPeriodTypes.Normal))
                                {
                                    normalHours += periodPay;
                                }
                            }
                        }

                        // Normal hours minus agreed hours: 8 normal hours against 7.5 agreed adds
                        // 0.5, plus any other periods' bank hours.
                        hoursNormalTB = hoursNormalTB - agrTimeHrs;
                        hoursToTimebank = hoursToTimebank + hoursNormalTB;

                        // Time from absences whose reasons remove it from the bank is subtracted,
                        // based on the worked times modified during pay splitting.
                        TimeSpan hoursRemovedFromTB = Absences.CountRemoveTBTime(
                            absenceReasons, modifiedWorkedTimes);
                        hoursToTimebank -= hoursRemovedFromTB.TotalHours;
                    }

                    // Null when no period had positive pay.
                    string saleryGroupStr = paidTime != null ? paidTime.ToString() : null;

                    // Without time bank use, both balance values are zeroed; more-time hours are
                    // kept.
                    if (!shouldUseTimebank)
                    {
                        hoursToTimebank = hoursNormalTB = 0;
                    }

                    // Add possible extra pays defined within the same city as employee.
                    double nbrExtraPayHours = 0;
                    // Runs only when both extra-pay inputs are supplied, as on the
                    // RecalculateTimebank path.
                    if (extraPaySetEditions != null && extraPayDefs != null)
                    {
                        TimeStringCol workTimes = Absences.GetWorkedTime(plannedTimeStrings,
                            workedTimeStrings, modifiedWorkedTimes, absenceReasons);

                        // No extra pay after the employee's end date.
                        if (emplEndDate >= date)
                        {
                            DataRow edition = extraPaySetEditions.GetEdition(
                                salaryInfo.ExtraPaySetID, date);
                            if (edition != null)
                            {
                                // Get registred times if any
                                IList<CalcAgreedWorkedTime> emplCalcAgreedWorkTimes = emplCalculatedAgreedWorkedTimes != null ?
                                    (List<CalcAgreedWorkedTime>)emplCalculatedAgreedWorkedTimes[dateStr] : null;
                                DataRow[] epRows = extraPayDefs.GetEditionRows(
                                    (int)edition["EDITION_ID"]);
                                foreach (DataRow epRow in epRows)
                                {
                                    int orderIndex = (int)epRow["ORDER_INDEX"];
                                    bool useOriginalPay = ExtraPayDefs.IsOriginalPay(epRow);
                                    bool dailyPay = ExtraPayDefs.IsDaylyPay(epRow);
                                    bool onlyWorkDayPay = ExtraPayDefs.IsOnlyWorkDayPay(epRow);
                                    // Daily pays limited to work days are skipped when the day has
                                    // no worked time.
                                    if (dailyPay && onlyWorkDayPay &&
                                        workTimes.Length <= TimeSpan.Zero)
                                        continue;

                                    // Returns the tariff, whether it applies to agreed hours, and
                                    // the reference texts used in the period name and purpose.
                                    double extraPayTariff = salarySystem.GetTariff(epRow, date, employeeID,
                                        countryCode, emplBirthDate,
                                        municipalityID, countries, departments, depID, out bool calculateFromAgreedHours,
                                        out string reference, out string ageReference);

                                    string epSortKey = string.Format("{0:00}_{1:00000}",
                                        orderIndex, extraPayTariff * 10000);
                                    // Agreed-hour tariffs multiply normal pay, or total pay plus
                                    // earlier extras. Rows are taken in the order GetEditionRows
                                    // returns, so earlier extras feed later ones: 0.1 × (1000 +
                                    // 50) = 105. Other non-daily tariffs become an approximate day
                                    // amount.
                                    if (calculateFromAgreedHours)
                                        extraPayTariff *= useOriginalPay ? normalHours : totalPaidHours + nbrExtraPayHours;
                                    else if (!dailyPay)
                                        extraPayTariff = CommonFunctions.CalculateAproxDayPay(date, extraPayTariff);

                                    // Non-agreed-hour amounts are scaled by the department's share
                                    // of the day's work.
                                    if (!calculateFromAgreedHours)
                                    {
                                        double agrDepHrs = agreementSystem.CalculateDefaultDepShare(employeeID,
                                            depID, agreedPlanNoHolidays, date);
                                        double depShare = agreementSystem.CalculateWorkingDepartmentShare(depID,
                                            emplCalcAgreedWorkTimes, agrDepHrs);
                                        extraPayTariff *= depShare;
                                    }
                                    // Only positive amounts become Extra periods, and they raise
                                    // the base for later agreed-hour extras.
                                    if (extraPayTariff > 0)
                                    {
                                        nbrExtraPayHours += extraPayTariff;
                                        string intName = ExtraPayDefs.GetIntShortName(epRow, ageReference);
                                        string purpose =
                                            string.Format("Extra pay {0} ({1})",
                                            ExtraPayDefs.GetExtraPayTypeText(epRow),
                                            reference);
                                        PayPeriod period = new PayPeriod((string)null,
                                            PayPeriodTypes.Extra, purpose);
                                        period.CalculatedSalary = extraPayTariff;
                                        period.IntName = intName;
                                        payPeriods.Add(period);
                                    }
                                }
                            }
                        }
                    }

                    // Added rather than assigned, because several plan rows can contribute to the
                    // same day.
                    calculatedHours[index] += hoursToTimebank;
                    calculatedOtHours[index] += moreTimeHoursToTimebank;

                    // if report should be shown save condenced data
                    if (regDaySpecList != null)
                    {
                        // Condensed day record. BalanceTime is this row's time bank hours, while
                        // Worked includes the joined absence scopes.
                        RegDaySpec spec = default(RegDaySpec);
                        spec.PlanDate = date;
                        spec.CountryCode = countryCode;
                        spec.EmployeeID = employeeID;
                        spec.DepartmentID = depID;
                        spec.IsHoliday = isHoliday;
                        spec.Agreed = agreedTimesNoHolidaysStr;
                        spec.AgreedTime = agreedTimesNoHolidays.Length;
                        spec.Planned = plannedTimes;
                        spec.PlannedTime = plannedTimeStrings.Length;
                        spec.Registered = regStr;
                        spec.RegisteredTime = workedTimeStrings.Length;
                        spec.Worked = absenceTimes.ToString();
                        spec.WorkedTime = absenceTimes.Length;
                        spec.Paid = saleryGroupStr;
                        spec.PaidTime = paidTimeLength;
                        spec.BalanceTime = TimeSpan.FromHours(hoursToTimebank);
                        spec.NormalTBHours = hoursNormalTB;
                        spec.PayPeriods = payPeriods;
                        spec.ShouldUseTimebank = shouldUseTimebank;
                        regDaySpecList.Add(spec);
                    }
                    // The day's row is found or created, then set to the running total over the
                    // plan rows seen so far, in minutes.
                    if (timeBankTable != null)
                    {
                        DataRow row1 = timeBankTable.FindRow(employeeID, date);
                        if (row1 == null)
                            row1 = timeBankTable.AddNewRow(employeeID, date);
                        row1["MINUTES"] = calculatedHours[index] * 60;
                        row1["MORE_TIME_MIN"] = calculatedOtHours[index] * 60;
                    }

                    // Fires after each day of each plan row.
                    if (DateCalculated != null)
                        DateCalculated(this, startDate, endDate, date);
                }
            }

            // update results in plantime cells
            double timeDifference = 0.0;
            // Totals of the whole range, returned whether or not anything is saved.
            double timeOtDifference = 0.0;

            StringBuilder values = new StringBuilder();
            StringBuilder moreTimeValues = new StringBuilder();
            // First date of the chunk being built for UpdateTimeBank.
            DateTime valueStartDate = startDate;
            // Calculate total balance and update store
            for (int index = 0; index < calculatedHours.Length; index++)
            {
                DateTime date = startDate.AddDays(index);
                double hours = calculatedHours[index];
                double moreTimeHours = calculatedOtHours[index];
                // Skipped when a detail list is requested, so nothing is saved on that path.
                if (!returnRegDaySpecList)
                {
                    appendAsMinutes(ref values, hours);
                    appendAsMinutes(ref moreTimeValues, moreTimeHours);
                    // Past 3900 characters the chunk is saved, and the next chunk starts on the
                    // following day.
                    if (values.Length > 3900 || moreTimeValues.Length > 3900)
                    {
                        UpdateTimeBank(employeeID, valueStartDate, values.ToString(),
                            moreTimeValues.ToString());
                        valueStartDate = date.AddDays(1);
                        values = new StringBuilder();
                        moreTimeValues = new StringBuilder();
                    }
                }
                timeDifference += hours;
                timeOtDifference += moreTimeHours;
            }
            // Saves the last partial chunk; nothing is sent when saving was skipped.
            if (values.Length > 0 || moreTimeValues.Length > 0)
            {
                UpdateTimeBank(employeeID, valueStartDate, values.ToString(),
                    moreTimeValues.ToString());
            }

            // The totals cover every plan row and every day of the range.
            return new TimeBankRec(timeDifference, timeOtDifference, startDate, endDate);
		}

        private void appendAsMinutes(ref StringBuilder values, double hours)
        {
            // Math.Round uses banker's rounding by default: 1.25 hours gives 75, and 0.025 hours
            // (1.5 minutes) gives 2.
            int intVal = (int)Math.Round(hours * 60);
            if (values.Length > 0)
                values.Append(",");
            values.Append(intVal);
        }

        private bool isWorkDay(DateTime date, int employeeID)
        {
            Plan plan;
            // Dates inside the loaded no-holiday plan use it; other dates read or reuse an extra
            // plan.
            if (planNoHolidays.StartDate <= date && planNoHolidays.EndDate >= date)
                plan = planNoHolidays;
            else
                plan = readExtraPlan(employeeID, date);

            if (plan != null)
            {
                IList<string> planStrings = plan.GetPlannedTimeStrings(employeeID, date);
                // A day counts as a work day when its planned times are not all zero; without a
                // plan the calendar rule decides.
                return !CommonFunctions.IsZeroTimeString(planStrings);
            }
            return CommonFunctions.IsWorkDay(date);
        }

        private Plan readExtraPlan(int employeeID, DateTime date)
        {
            Plan plan;
            // The cached extra plan is reused only when it covers the date.
            if (extraReadPlans != null && extraReadPlans.ContainsKey(employeeID)
                && ((Plan)extraReadPlans[employeeID]).StartDate <= date &&
                ((Plan)extraReadPlans[employeeID]).EndDate >= date)
                plan = (Plan)extraReadPlans[employeeID];
            else
            {
                // Before the loaded plan, the read covers the requested date up to the day before
                // that plan; after it, the read runs from the day after the plan to the requested
                // date.
                DateTime start = date > planNoHolidays.EndDate ? planNoHolidays.EndDate.AddDays(1) : date;
                // The extra plan is read from the requested date up to the day before the loaded
                // plan. For a date after the loaded plan it is read from the day after that plan
                // up to the requested date.
                DateTime end = date > planNoHolidays.EndDate ? date : planNoHolidays.StartDate.AddDays(-1);
                // A successful read replaces any earlier cached plan for this employee.
                if (readExtraPlan(employeeID, start, end, out plan))
                {
                    if (extraReadPlans == null)
                        extraReadPlans = new Hashtable();
                    if (extraReadPlans.ContainsKey(employeeID))
                        extraReadPlans.Remove(employeeID);
                    extraReadPlans.Add(employeeID, plan);
                }
            }
            return plan;
        }

        private bool readExtraPlan(int employeeID, DateTime readStart, DateTime readEnd, out Plan extraPlan)
        {
            // Only the plan without holidays is kept; the other outputs are discarded, and the
            // result is always reported as read.
            workPlanSystem.ReadFinalPlan(employeeRec, absences,
                readStart, readEnd,
                out _, out _, out extraPlan, out _);

            return true;
        }

        private bool isHoliday(DateTime date, int employeeID)
        {
            // The country comes from the employee's first plan row, and without rows the day is
            // never a holiday. Dates outside the loaded plan are still looked up in the same
            // holiday cells.
            DataRow[] rows = planNoHolidays.FindEmployeeRows(employeeID);
            if (rows.Length > 0)
            {
                string countryCode = (string)rows[0]["COUNTRY_CODE"];
                string dateStr = date.ToString("yyyy-MM-dd");
                string key = CommonFunctions.GetKey(countryCode, dateStr);
                return holidayCells.Contains(key);
            }
            return false;
        }

        #endregion
    }
}
