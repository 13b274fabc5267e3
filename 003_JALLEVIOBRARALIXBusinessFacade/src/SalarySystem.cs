/*
 * Computes how one employee's day of work is split into paid periods, and the per-date week
 * balances behind that split, on top of salary, shift-role and manual-pay data access. Salary rows
 * are read through SalaryData, can be kept in MemCash per employee, and are saved in one
 * SqlTransaction when their shift-role rows changed. SplitPayHours turns agreed, planned or
 * registered time strings into PayPeriod objects collected in a SortedDictionary by key.
 * Rule-based SHIFT, OT and UT periods come first, then more-time, shift-role and a single Normal
 * period, and last the absence periods after absence time is cut from the rest. GetWeekBalance
 * separately turns each agreed-time range into per-date balance and UT balance values by capping
 * days and weeks against rule hours, after cost-move rules shift time between neighbouring days.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using JALLEVIO.BRARALIX.DataAccess;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for SalarySystem.
	/// </summary>
	public class SalarySystem
	{
		/// <summary>
		/// Data-access objects are created with each SalarySystem and shared by all of its calls;
		/// they are the only fields the class keeps.
		/// </summary>
		SalaryData data = new SalaryData();
		SalaryShiftRoleData shiftRoleData = new SalaryShiftRoleData();
		ManualPayData manualPayData = new ManualPayData();

		/// <summary>
		/// Returns one employee's salary rows with the shift-role rows attached and EmployeeID set.
		/// With useCash true, a hit in MemCash under "EmployeeSalaries" and the employee ID is
		/// returned without a database read, and a miss is read and then stored; with useCash false
		/// MemCash is neither read nor written.
		/// </summary>
		public Salaries GetEmployeeSalaries(int employeeID, bool useCash)
		{
			object cashValue;
			if (useCash && MemCash.Fetch("EmployeeSalaries", employeeID, out cashValue))
				return (Salaries)cashValue;

			// SalaryShiftRoleData and EmployeeID are set here rather than by the data layer;
			// UpdateSalaries relies on both when it saves and re-stores the object.
			Salaries emplSalaries = data.GetEmployeeSalaries(employeeID);
			emplSalaries.SalaryShiftRoleData = shiftRoleData.GetSalaryShiftRoles(employeeID);
			emplSalaries.EmployeeID = employeeID;
			if (useCash)
				MemCash.Cash("EmployeeSalaries", employeeID, emplSalaries);
			return emplSalaries;
		}

		/// <summary>
		/// Passes the comma-separated ID string straight to the data layer; unlike
		/// GetEmployeeSalaries it attaches no shift-role rows, sets no EmployeeID and leaves
		/// MemCash alone.
		/// </summary>
		public Salaries GetSalariesMultipleEmpl(string employeeIDs)
		{
			Salaries emplSalaries = data.GetEmployeeSalariesMultipleEmpl(employeeIDs);
			return emplSalaries;		
		}

		/// <summary>
		/// Loads into MemCash the salaries of each listed employee not already stored, with one
		/// batched salary query for all of them and one shift-role query per employee. When MemCash
		/// holds no "EmployeeSalaries" entries at all, every given ID is loaded; employees already
		/// present keep their stored object. An empty list, or IDs that are all present, never
		/// reach the database.
		/// </summary>
		public void UpdateSalariesCashMultipleEmpl(IList<int> employeeIDs)
		{
			IList<int> newEmployeeIDs = new List<int>();
			if (MemCash.ContainsCash("EmployeeSalaries"))
			{
				foreach (int employeeID in employeeIDs)
				{
					if (!MemCash.Contains("EmployeeSalaries", employeeID))
						newEmployeeIDs.Add(employeeID);
				}
			}
			else
			{
				// The caller's list itself is used here, not a copy; it is only read below.
				newEmployeeIDs = employeeIDs;
			}
			if (newEmployeeIDs.Count > 0)
			{
				// All missing IDs go into one comma-separated string for a single query, so the
				// shared result must then be split per employee below.
				string commaSepEmployeeIds = DataHelper.GetCommaSepString(newEmployeeIDs);
				Salaries allSalaries = data.GetEmployeeSalariesMultipleEmpl(commaSepEmployeeIds);
				foreach (int employeeID in newEmployeeIDs)
				{
					// Each employee gets its own Salaries object filled by ImportRow from the
					// shared result, so the stored objects share no rows; an employee with no
					// salary rows is still stored, with an empty table.
					Salaries emplSalaries = new Salaries();
					DataRow[] rows = allSalaries.GetEmployeeRows(employeeID);
					foreach (DataRow salaryRow in rows)
					{
						emplSalaries.ImportRow(salaryRow);
					}
					emplSalaries.SalaryShiftRoleData = shiftRoleData.GetSalaryShiftRoles(employeeID);
					emplSalaries.EmployeeID = employeeID;
					MemCash.Cash("EmployeeSalaries", employeeID, emplSalaries);
				}
			}
		}

		/// <summary>
		/// Saves the salary rows and, when the attached shift-role table has changes, saves both in
		/// one transaction so shift-role rows can point at newly inserted salary rows. Without
		/// shift-role changes the salaries go through the non-transactional overload. With
		/// updateCash the passed object is stored in MemCash under its EmployeeID, which must
		/// already be set, as GetEmployeeSalaries does.
		/// </summary>
		public void UpdateSalaries(Salaries salaries, bool updateCash)
		{
			// if IDs added/changed
			if (salaries.SalaryShiftRoleData != null && DataHelper.TableChanged(salaries.SalaryShiftRoleData))
			{
				// The connection is opened here and closed in finally on every path, including
				// after a rollback.
				SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
				conn.Open();
				SqlTransaction tran = conn.BeginTransaction();
				try
				{
					// Insert new Salaries rows and update RowID
					Hashtable id2NewRowDict = salaries.GetNewRowTable();
					// The new-row table must be taken before this insert, because the insert
					// assigns RowID values to the new salary rows and UpdateSalaryIDs then needs
					// the recorded rows to rewrite the shift-role references to them.
					data.UpdateSalaries(salaries, tran);
					// match IDs with new Salaries RowID values; update table
					salaries.SalaryShiftRoleData.UpdateSalaryIDs(id2NewRowDict);
					// process SalaryShiftRoleData as usual
					shiftRoleData.UpdateSalaryShiftRoles(salaries.SalaryShiftRoleData, tran);
					// Commit only after both tables are written; a failure in either rolls back
					// both, and the exception goes on to the caller.
					tran.Commit();
				}
				catch (Exception ex)
				{
					tran.Rollback();
					throw ex;
				}
				finally
				{
					conn.Close();
				}
			}
			else
			{
				// Shift-role data that is null or unchanged needs no ID remapping, so the salaries
				// are saved alone.
				data.UpdateSalaries(salaries);
			}
			// MemCash is updated only after the save returned without an exception, so a failed
			// save leaves the stored salaries as they were.
			if (updateCash)
				MemCash.Cash("EmployeeSalaries", salaries.EmployeeID, salaries);
		}


		/// <summary>
		/// Plan-based overload for callers that do not need the absence scope; it forwards to the
		/// full version and drops the out value.
		/// </summary>
		public IList<PayPeriod> SplitPayHours(string planTimeString, string agreedTimeString,
			DateTime date, SalaryInfo salaryInfo, DataRow holidayRow, TimeSpan weekBalance, TimeSpan weekUTBalance, DataRow[] absenceRows, AbsenceReasons absenceReasons)
		{
			IDictionary<DataRow, IList<string>> absenceScope;
			return SplitPayHours(planTimeString, agreedTimeString, date, salaryInfo, holidayRow, weekBalance, weekUTBalance, absenceRows,
				absenceReasons, out absenceScope);
		}

		/// <summary>
		/// Splits one day's planned time into pay periods against the agreed time, holiday row,
		/// week balances and absences, returning them in key order. Absences first shorten the plan
		/// (not on holidays). The stages then run in a fixed order because each records the time it
		/// claimed in a shared list that later stages cut out: SHIFT, OT, more time, shift roles,
		/// UT, Normal, and last absence periods after absence time is removed from the rest.
		/// absenceScope is replaced near the end by the absence rows and times that are actually
		/// paid.
		/// </summary>
		public IList<PayPeriod> SplitPayHours(string planTimeString, string agreedTimeString,
			DateTime date, SalaryInfo salaryInfo, DataRow holidayRow, TimeSpan weekBalance, TimeSpan weekUTBalance, DataRow[] absenceRows, AbsenceReasons absenceReasons, out IDictionary<DataRow, IList<string>> absenceScope)
		{
			// Here a non-null holiday row alone makes the day a holiday; findAbsenceScopes later
			// decides it from the length of the holiday time instead.
			bool isHoliday = holidayRow != null;
			// Pay periods are keyed by sort key; a stage that reuses a key merges its time into
			// the existing period instead of adding a second one.
			SortedDictionary<string, PayPeriod> payPeriods = new SortedDictionary<string, PayPeriod>();

			// Collects time claimed by OT and UT periods; the Normal stage cuts this out so the
			// same minutes are not paid twice.
			IList<string> overlappedPeriodTimeStrings = new List<string>();
			// Collects only holiday OT time, which is later cut from the holiday pay period.
			IList<string> periodTimeStrings = new List<string>();
			IList<string> absencePeriodTimeStrings = new List<string>();
			IList<string> overallAgreedPeriodTimeStrings, overallUTPeriodTimeStrings, overallOTPeriodTimeStrings;
			bool isMinusTime = false;	// never used here in SplitPayHours since only registered time could be minus time

			TimeStringCol agreedTimeCol = new TimeStringCol(agreedTimeString);

			// The clone is passed by ref and replaced by GetHolidayTime, so agreedTimeCol keeps
			// the full agreed time for the break and ExtraSum steps while the clone ends up with
			// working hours only.
			TimeStringCol agreedTimeColClone = agreedTimeCol.GetClone();
			TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimeColClone);
			//NOTE! agreedTimeColClone now contains WORKING hours (not holiday hours)

			TimeStringCol planTimeCol = new TimeStringCol(planTimeString);
			// Breaks are taken from the agreed time, so the plan loses the agreed break slots even
			// if it marks none itself; this break-free plan feeds the SHIFT stage.
			TimeStringCol planNoBreaksCol = planTimeCol.CutBreaks(agreedTimeCol.GetBreaks());

			// absence handling
			IList<string> timeStrings;
			// This first absence scope serves only to shorten the plan; findAbsenceScopes computes
			// it again before the absence stage.
			absenceScope = Absences.GetAbsenceScope(absenceRows, absenceReasons, date, planTimeCol, agreedTimeCol, isHoliday, holidayRow, out timeStrings);
			TimeStringCol absenceTimeCol = TimeStringCol.FromTimeStringList(timeStrings);
			string origPlanTimeString = planTimeString;
			// On holidays the plan stays whole here, so absence on those days is handled only in
			// the final absence stage.
			if (planTimeCol.IsValid && absenceTimeCol.Length > TimeSpan.Zero && !isHoliday)	// planTimeCol shortened with absences
			{
				planTimeCol = Absences.GetWorkedTime(planTimeCol, absenceScope, absenceReasons);
				planNoBreaksCol = planTimeCol.CutBreaks();
				planTimeString = planTimeCol.ToString();
			}
			// Taken after any absence shortening, so SHIFT periods cover only the time actually
			// worked.
			string planNoBreaksString = planNoBreaksCol.ToString();

			// Registered time here is the possibly shortened plan joined with the holiday hours;
			// it is used only on holidays, to find OT beyond the day's overall OT.
			TimeStringCol registeredTimeCol = planTimeCol.Join(holidayTimeCol);

			// A null column gives a null string instead of an exception; a null working-hours
			// string selects the second holiday branch below.
			string agreedTimeWorkingString = (agreedTimeColClone == null ? null : agreedTimeColClone.ToString());
			string holidayTimeString = (holidayTimeCol == null ? null : holidayTimeCol.ToString());
			string registeredTimeString = (registeredTimeCol == null ? null : registeredTimeCol.ToString());

			IList<string> agreedPeriodTimeStrings, utPeriodTimeStrings, otPeriodTimeStrings;
			// On a holiday OT is worked out twice: once for the whole day against working hours
			// only, and once for the holiday-joined registered time minus that overall OT. The
			// second result becomes OT periods whose time goes to periodTimeStrings and is later
			// cut from the holiday pay period.
			if (isHoliday)
			{
				// The out parameters are declared otPeriods, utPeriods, planPeriods, so overall
				// OT, UT and agreed scopes come back in that order.
				findUTAndOTScopes(agreedTimeWorkingString, planTimeString, weekBalance, weekUTBalance,
					out overallOTPeriodTimeStrings, out overallUTPeriodTimeStrings, out overallAgreedPeriodTimeStrings);

				if (agreedTimeWorkingString != null)
				{
					registeredTimeCol = registeredTimeCol.CutTimeStrings(overallOTPeriodTimeStrings);
					registeredTimeString = (registeredTimeCol == null ? null : registeredTimeCol.ToString());
					findUTAndOTScopes(agreedTimeString, registeredTimeString, weekBalance, weekUTBalance,
						out otPeriodTimeStrings, out utPeriodTimeStrings, out agreedPeriodTimeStrings);
				}
				else
				{
					// With no working hours on the holiday, agreed time is compared with itself,
					// which gives OT only for a positive weekBalance and UT only for a positive
					// weekUTBalance.
					findUTAndOTScopes(agreedTimeString, agreedTimeString, weekBalance, weekUTBalance,
						out otPeriodTimeStrings, out utPeriodTimeStrings, out agreedPeriodTimeStrings);
				}

				// Holiday OT periods are matched against the second agreed scope and recorded in
				// periodTimeStrings rather than in the overlapped list.
				splitAddPayPeriods(otPeriodTimeStrings, agreedPeriodTimeStrings, date, holidayRow, salaryInfo,
					true, PayPeriodTypes.OT, ref payPeriods, ref periodTimeStrings, isMinusTime);
			}
			else
			{
				// Outside holidays, OT and UT come straight from agreed time versus the shortened
				// plan.
				findUTAndOTScopes(agreedTimeString, planTimeString, weekBalance, weekUTBalance,
					out overallOTPeriodTimeStrings, out overallUTPeriodTimeStrings, out overallAgreedPeriodTimeStrings);
			}

			// calculate night periods
			IList<string> uncheckedPeriodTimeStrings = new List<string>();
			// SHIFT rules are matched against the break-free plan; the claimed time goes to a
			// local list nobody reads, so SHIFT pay overlaps Normal time instead of reducing it.
			splitAddPayPeriods(planNoBreaksString, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.SHIFT, ref payPeriods, ref uncheckedPeriodTimeStrings, isMinusTime);

			// calculate OT periods
			splitAddPayPeriods(overallOTPeriodTimeStrings, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.OT, ref payPeriods, ref overlappedPeriodTimeStrings, isMinusTime);

			// More time is taken from the plan against the agreed time, leaving out time already
			// claimed by OT; the returned pieces are cut from Normal time later, and null means
			// none.
			IList<string> moreTimePeriods = splitAddMoreTimePayPeriod(planTimeString, agreedTimeString,
				overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);

			// calculate Shiftrole periods
			IList<string> otherSumShiftRolePeriodTimeStrings;
			// Shift-role periods come from marked pieces of the plan string and are paid in
			// addition; their pieces, or under FullNormalTime only the other-sum ones, are cut
			// from Normal time later.
			IList<string> shiftRolePeriods = splitAddShiftRolePayPeriod(planTimeString, agreedTimeString,
				overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime,
				out otherSumShiftRolePeriodTimeStrings);

			// calculate UT periods
			TimeStringCol overlapCol = TimeStringCol.FromTimeStringList(overallOTPeriodTimeStrings);
			// OT time that no OT rule claimed moves into UT: the overall OT minus what OT periods
			// recorded, joined with the overall UT. Example: overall OT 16:00-18:00 with only
			// 16:00-17:00 matched by a rule leaves 17:00-18:00 to be tried as UT.
			overlapCol = overlapCol.CutTimeStrings(overlappedPeriodTimeStrings);
			overlapCol = overlapCol.Join(TimeStringCol.FromTimeStringList(overallUTPeriodTimeStrings));
			overallUTPeriodTimeStrings = overlapCol.ToTimeStringList(true);

			// UT periods add their claimed time to the same overlapped list, so Normal time
			// excludes both OT and UT.
			splitAddPayPeriods(overallUTPeriodTimeStrings, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.UT, ref payPeriods, ref overlappedPeriodTimeStrings, isMinusTime);

			// calculate Normal periods
			// also include holiday pays not covering work hours
			if (isHoliday)
			{
				// ExtraSum pays the holiday hours on top, so only plan time outside the agreed
				// time is split as Normal work; every other mode splits the whole plan.
				HolidayPayModes holidayPayMode = Holidays.GetHolidayPayMode(holidayRow);
				if (holidayPayMode == HolidayPayModes.ExtraSum)
				{
					// split time added to agreement at holiday registration
					TimeStringCol extraTimeCol = new TimeStringCol(planTimeString);
					// Example: a plan of 08:00-18:00 against agreed 08:00-16:00 leaves 16:00-18:00
					// as extra time.
					extraTimeCol = extraTimeCol.CutTimeStrings(agreedTimeCol);
					if (extraTimeCol.Length > TimeSpan.Zero)
					{
						splitAddNormalPayPeriod(extraTimeCol.ToString(), agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings,
							overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
					}
				}
				else
				{
					// normal (greedily adjust) split for both holiday and work time
					splitAddNormalPayPeriod(planTimeString, agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings,
						overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
				}

				// holiday pay period
				splitAddNormalPayPeriod(holidayTimeString, holidayTimeString, absenceTimeCol, null, null, null, periodTimeStrings,
					date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
			}
			else
			{
				// normal (greedily adjust) split for work time
				splitAddNormalPayPeriod(planTimeString, agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings,
					overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
			}

			// calculate absence pay periods
			IList<string> absencePlanTimeScope;
			// The absence scope is rebuilt from the original, unshortened plan, because the plan
			// used above may already have absences cut out; this also replaces the absenceScope
			// value set at the start of the method.
			findAbsenceScopes(ref agreedTimeString, ref origPlanTimeString, out absencePlanTimeScope, date, holidayRow,
				absenceRows, absenceReasons, out absenceScope);
			// Absence-action time that is not paid as absence is removed from every period;
			// periods for which RemoveTimePeriods returns false are dropped.
			removeAbsencePeriods(absencePlanTimeScope, ref payPeriods);

			// look for splitHours periods that collide with absence
			splitAddAbsencePeriods(false, ref absenceScope, date, ref payPeriods, ref absencePeriodTimeStrings, isMinusTime);

			// The dictionary's key order becomes the order of the returned list.
			return normalizePayPeriods(payPeriods);
		}

		/// <summary>
		/// Copies the values, in ascending key order, into a new list that callers can extend, for
		/// example through AddManualPayPeriods, without touching the dictionary.
		/// </summary>
		private IList<PayPeriod> normalizePayPeriods(SortedDictionary<string, PayPeriod> payPeriods)
		{
			PayPeriod[] temp = new PayPeriod[payPeriods.Count];
			payPeriods.Values.CopyTo(temp, 0);
			return new List<PayPeriod>(temp);
		}

		/// <summary>
		/// Registered-time overload for callers that do not need the absence scope.
		/// </summary>
		public IList<PayPeriod> SplitPayHours(string regTimeString, string planTimeString, string agreedTimeString,
			DateTime date, SalaryInfo salaryInfo, DataRow holidayRow, TimeSpan weekBalance, TimeSpan weekUTBalance, DataRow[] absenceRows, AbsenceReasons absenceReasons)
		{
			IDictionary<DataRow, IList<string>> absenceScope;
			return SplitPayHours(regTimeString, planTimeString, agreedTimeString, date, salaryInfo, holidayRow,
				weekBalance, weekUTBalance, absenceRows, absenceReasons, out absenceScope);
		}

		/// <summary>
		/// Same staged split as the plan-based version, but driven by registered time: absences
		/// shorten registered time on every day, holidays included; outside holidays UT and OT
		/// compare agreed with worked time; SHIFT uses worked time without breaks; and the
		/// more-time, shift-role and Normal stages use the registered string. Negative registered
		/// time sets IsMinusTime on created periods, and absence periods may be paid over
		/// registered time when their pay plan allows it.
		/// </summary>
		public IList<PayPeriod> SplitPayHours(string regTimeString, string planTimeString, string agreedTimeString,
			DateTime date, SalaryInfo salaryInfo, DataRow holidayRow, TimeSpan weekBalance, TimeSpan weekUTBalance, DataRow[] absenceRows, AbsenceReasons absenceReasons, out IDictionary<DataRow, IList<string>> absenceScope)
		{
			bool isHoliday = holidayRow != null;
			SortedDictionary<string, PayPeriod> payPeriods = new SortedDictionary<string, PayPeriod>();

			IList<string> overlappedPeriodTimeStrings = new List<string>();
			IList<string> periodTimeStrings = new List<string>();
			IList<string> absencePeriodTimeStrings = new List<string>();
			IList<string> overallAgreedPeriodTimeStrings, overallUTPeriodTimeStrings, overallOTPeriodTimeStrings;
			// Read from the registered string and copied into each period that is created, so
			// negative registrations are marked on their pay types.
			bool isMinusTime = TimeStringCol.ContainsMinusTime(regTimeString);

			TimeStringCol agreedTimeCol = new TimeStringCol(agreedTimeString);

			TimeStringCol agreedTimeColClone = agreedTimeCol.GetClone();
			TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimeColClone);
			//NOTE! agreedTimeColClone now contains WORKING hours (not holiday hours)

			TimeStringCol planTimeCol = new TimeStringCol(planTimeString);
			planTimeCol.CutBreaks(agreedTimeCol.GetBreaks());

			TimeStringCol regTimeCol = new TimeStringCol(regTimeString);
			// Registered time joined with holiday hours; used only in the holiday branch to find
			// OT beyond the overall OT.
			TimeStringCol registeredTimeCol = regTimeCol.Join(holidayTimeCol);
			// get reg time without breaks
			TimeStringCol regNoBreaksCol = regTimeCol.CutBreaks(agreedTimeCol.GetBreaks());
			string regNoBreaksString = regNoBreaksCol.ToString();

			string agreedTimeWorkingString = (agreedTimeColClone == null ? null : agreedTimeColClone.ToString());
			string holidayTimeString = (holidayTimeCol == null ? null : holidayTimeCol.ToString());
			string registeredTimeString = (registeredTimeCol == null ? null : registeredTimeCol.ToString());

			// Used as they are when no absence overlaps; otherwise replaced below by worked time
			// without absence.
			string workedTimeString = regTimeString;
			string workedNoBreaksString = regNoBreaksString;

			// get reg absences and worked time
			IList<string> timeStrings;
			// This first scope only serves to find worked time; findRegAbsenceScopes rebuilds it
			// near the end.
			absenceScope = Absences.GetRegAbsenceScope(absenceRows, absenceReasons, date, regTimeCol, planTimeCol, agreedTimeCol, isHoliday, holidayRow, out timeStrings);
			TimeStringCol absenceTimeCol = TimeStringCol.FromTimeStringList(timeStrings);
			// Unlike the plan-based version, there is no holiday test, so registered time is
			// shortened by absences on holidays too.
			if (regTimeCol.IsValid && absenceTimeCol.Length > TimeSpan.Zero)
			{
				TimeStringCol workedTimeCol = Absences.GetWorkedTime(regTimeCol, absenceScope, absenceReasons);
				workedTimeString = workedTimeCol.ToString();
				TimeStringCol workedNoBreaksCol = workedTimeCol.CutBreaks();
				workedNoBreaksString = workedNoBreaksCol.ToString();
			}

			IList<string> agreedPeriodTimeStrings, utPeriodTimeStrings, otPeriodTimeStrings;
			if (isHoliday)
			{
				// On holidays OT uses the full registered string, not the absence-shortened worked
				// time.
				findUTAndOTScopes(agreedTimeWorkingString, regTimeString, weekBalance, weekUTBalance,
					out overallOTPeriodTimeStrings, out overallUTPeriodTimeStrings, out overallAgreedPeriodTimeStrings);

				if (agreedTimeWorkingString != null)
				{
					registeredTimeCol = registeredTimeCol.CutTimeStrings(overallOTPeriodTimeStrings);
					registeredTimeString = (registeredTimeCol == null ? null : registeredTimeCol.ToString());
					findUTAndOTScopes(agreedTimeString, registeredTimeString, weekBalance, weekUTBalance,
						out otPeriodTimeStrings, out utPeriodTimeStrings, out agreedPeriodTimeStrings);
				}
				else
				{
					findUTAndOTScopes(agreedTimeString, agreedTimeString, weekBalance, weekUTBalance,
						out otPeriodTimeStrings, out utPeriodTimeStrings, out agreedPeriodTimeStrings);
				}

				splitAddPayPeriods(otPeriodTimeStrings, agreedPeriodTimeStrings, date, holidayRow, salaryInfo,
					true, PayPeriodTypes.OT, ref payPeriods, ref periodTimeStrings, isMinusTime);
			}
			else
			{
				// Outside holidays the worked time, without absences, is compared with the agreed
				// time.
				findUTAndOTScopes(agreedTimeString, workedTimeString, weekBalance, weekUTBalance,
					out overallOTPeriodTimeStrings, out overallUTPeriodTimeStrings, out overallAgreedPeriodTimeStrings);
			}

			// calculate night periods
			IList<string> uncheckedPeriodTimeStrings = new List<string>();
			// SHIFT rules see worked time without breaks; their claimed time does not reduce
			// Normal time.
			splitAddPayPeriods(workedNoBreaksString, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.SHIFT, ref payPeriods, ref uncheckedPeriodTimeStrings, isMinusTime);

			// calculate OT periods
			splitAddPayPeriods(overallOTPeriodTimeStrings, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.OT, ref payPeriods, ref overlappedPeriodTimeStrings, isMinusTime);

			// More time and shift roles use the raw registered string, absences included.
			IList<string> moreTimePeriods = splitAddMoreTimePayPeriod(regTimeString, agreedTimeString,
				overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);

			IList<string> otherSumShiftRolePeriodTimeStrings;
			IList<string> shiftRolePeriods = splitAddShiftRolePayPeriod(regTimeString, agreedTimeString,
				overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime,
				out otherSumShiftRolePeriodTimeStrings);

			// calculate UT periods
			TimeStringCol overlapCol = TimeStringCol.FromTimeStringList(overallOTPeriodTimeStrings);
			// Unclaimed OT joins UT exactly as in the plan-based version.
			overlapCol = overlapCol.CutTimeStrings(overlappedPeriodTimeStrings);
			overlapCol = overlapCol.Join(TimeStringCol.FromTimeStringList(overallUTPeriodTimeStrings));
			overallUTPeriodTimeStrings = overlapCol.ToTimeStringList(true);

			splitAddPayPeriods(overallUTPeriodTimeStrings, overallAgreedPeriodTimeStrings, date, holidayRow, salaryInfo,
				true, PayPeriodTypes.UT, ref payPeriods, ref overlappedPeriodTimeStrings, isMinusTime);

			// calculate Normal periods
			// also include holiday pays not covering work hours
			if (isHoliday)
			{
				// Holiday handling mirrors the plan-based version, with registered time in place
				// of the plan.
				HolidayPayModes holidayPayMode = Holidays.GetHolidayPayMode(holidayRow);
				if (holidayPayMode == HolidayPayModes.ExtraSum)
				{
					// split time added to agreement at holiday registration
					TimeStringCol extraTimeCol = new TimeStringCol(regTimeString);
					extraTimeCol = extraTimeCol.CutTimeStrings(agreedTimeCol);
					if (extraTimeCol.Length > TimeSpan.Zero)
					{
						splitAddNormalPayPeriod(extraTimeCol.ToString(), agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings, overlappedPeriodTimeStrings,
							date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
					}
				}
				else
				{
					// normal (greedily adjust) split for both holiday and work time
					splitAddNormalPayPeriod(regTimeString, agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings,
						overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
				}

				// holiday pay period
				splitAddNormalPayPeriod(holidayTimeString, holidayTimeString, absenceTimeCol, null, null, null, periodTimeStrings,
					date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
			}
			else
			{
				// normal (greedily adjust) split for work time
				splitAddNormalPayPeriod(regTimeString, agreedTimeString, absenceTimeCol, moreTimePeriods, shiftRolePeriods, otherSumShiftRolePeriodTimeStrings,
					overlappedPeriodTimeStrings, date, isHoliday, salaryInfo, ref payPeriods, isMinusTime);
			}

			// calculate absence pay periods
			IList<string> absencePlanTimeScope;
			// Rebuilt from registered absences; planTimeString and agreedTimeString are rewritten
			// by ref, and the returned removal scope is cut from every period next.
			findRegAbsenceScopes(ref agreedTimeString, ref planTimeString, ref regTimeString, out absencePlanTimeScope, date, holidayRow,
				absenceRows, absenceReasons, out absenceScope);
			// Unpaid absence-action time is cut from all periods before absence periods are added;
			// the true flag passed below lets pay plans with PayOverlappingRegTime keep absence
			// time that overlaps registered work.
			removeAbsencePeriods(absencePlanTimeScope, ref payPeriods);

			// look for splitHours periods that collide with absence
			splitAddAbsencePeriods(true, ref absenceScope, date, ref payPeriods, ref absencePeriodTimeStrings, isMinusTime);

			return normalizePayPeriods(payPeriods);
		}

		/// <summary>
		/// Split pay hours for absence, reg time could also be present
		/// </summary>
		/// <param name="absenceScope"></param>
		/// <param name="date"></param>
		/// <param name="payPeriods"></param>
		/// <param name="isMinusTime"></param>
		private void splitAddAbsencePeriods(bool regPlan, ref IDictionary<DataRow, IList<string>> absenceScope, DateTime date,
			ref SortedDictionary<string, PayPeriod> payPeriods, ref IList<string> periodTimeStrings, bool isMinusTime)
		{
			// For each absence row, gets its pay plan, optionally trims the other pay periods and
			// the absence time against each other, and adds the absence time to a pay period keyed
			// by the plan's calculated key, merging with any period of that key. regPlan true
			// together with PayOverlappingRegTime skips the trimming. absenceScope is replaced by
			// only the rows whose time list is non-empty, but every row still gets a period and is
			// added to its DataList.
			IEnumerator<KeyValuePair<DataRow, IList<string>>> enumerator = absenceScope.GetEnumerator();
			IDictionary<DataRow, IList<string>> newAbsenceScope = new Dictionary<DataRow, IList<string>>();
			while (enumerator.MoveNext())
			{
				IList<string> periods = enumerator.Current.Value;
				DataRow absenceRow = enumerator.Current.Key;
				AbsencePayPlan payPlan = Absences.GetPayPlan(absenceRow);
				// A zero calculated percentage marks the absence as unpaid; the created period is
				// then hidden unless ShowUnpaidAbsence is set.
				bool paidOvertime = payPlan.CalculatedProcentIsZero(date);

				// Trimming works on this row's own list: periods the plan does not pay lose the
				// absence time, and paid ones cut their time out of the absence, so the list may
				// shrink.
				if (!regPlan || !payPlan.PayOverlappingRegTime)
				{
					// reduces overlapping absence time
					removeAbsencePeriods(payPlan.PayOT, payPlan.PayUT, payPlan.PayShift, ref periods, ref payPeriods);
				}

				// remove null value and empty arrays
				if (periods != null && periods.Count > 0)
					newAbsenceScope.Add(absenceRow, periods);

				// add absence period
				string payPeriodKey = payPlan.GetCalculatedSortedKey(date);
				PayPeriod period;
				// Absences whose plans give the same calculated key share one period; only the
				// first row's plan sets the name, tariff, hidden flag and IsMinusTime, and later
				// rows just add time and their row.
				if (payPeriods.ContainsKey(payPeriodKey))
				{
					period = payPeriods[payPeriodKey];
					period.AddTimePeriods(periods);
				}
				else
				{
					string absencePlanName = payPlan.GetCalculatedPayPlanName(date);
					period = new PayPeriod(periods, PayPeriodTypes.Absence, absencePlanName);
					period.IsMinusTime = isMinusTime;	// include minustime status to paytype
					period.TariffType = PayTariffType.Index;
					period.Tariff = payPlan.GetCalculatedIndexTariff(date);
					period.Hidden = paidOvertime && !Configuration.Options.ShowUnpaidAbsence;
					payPeriods.Add(payPeriodKey, period);
				}
				// Every absence row is listed on its period, also when it contributed no time.
				period.DataList.Add(absenceRow);

				// add to scopes
				foreach (string periodString in periods)
				{
					// All of the row's absence time is appended to the caller's list, whether or
					// not the row kept a non-empty scope.
					periodTimeStrings.Add(periodString);
				}
			}
			// Replaces the caller's dictionary through ref; the original dictionary is not
			// modified.
			absenceScope = newAbsenceScope;
		}

		/// <summary>
		/// Trims pay periods and one absence's time against each other. Periods of types the plan
		/// does not pay, and every Normal period, lose the absence time and are dropped when
		/// RemoveTimePeriods returns false. Periods the plan does pay are kept whole, and unless
		/// FullNormalTime is set their time, SHIFT excepted, is cut out of the absence instead so
		/// it is not paid twice. Example: with payOT true, an OT period 16:00-17:00 and absence
		/// 15:00-17:00 leave absence 15:00-16:00.
		/// </summary>
		private void removeAbsencePeriods(bool payOT, bool payUT, bool payShift, ref IList<string> absenceScopeTS, ref SortedDictionary<string, PayPeriod> payPeriods)
		{
			SortedDictionary<string, PayPeriod>.Enumerator enumerator = payPeriods.GetEnumerator();
			SortedDictionary<string, PayPeriod> newPayPeriods = new SortedDictionary<string, PayPeriod>();
			// Starts as the full absence time and shrinks as paid periods cut their time out of
			// it.
			TimeStringCol registeredTimeCol = TimeStringCol.FromTimeStringList(absenceScopeTS);
			while (enumerator.MoveNext())
			{
				string key = enumerator.Current.Key;
				PayPeriod period = enumerator.Current.Value;
				if ((period.Type == PayPeriodTypes.OT && !payOT)
					|| (period.Type == PayPeriodTypes.UT && !payUT)
					|| (period.Type == PayPeriodTypes.SHIFT && !payShift)
					|| period.Type == PayPeriodTypes.Normal)
				{
					if (period.RemoveTimePeriods(absenceScopeTS))
						newPayPeriods.Add(key, period);
				}
				else
				{
					newPayPeriods.Add(key, period);
					if (!Configuration.Options.FullNormalTime && period.Type != PayPeriodTypes.SHIFT)
					{
						registeredTimeCol = registeredTimeCol.CutTimeStrings(period.TimePeriods);
					}
				}
			}
			// Written back to the caller's absence list only after every period is checked.
			absenceScopeTS = registeredTimeCol.ToTimeStringList(true);
			// A new dictionary replaces the old one through ref, so nothing is removed from the
			// dictionary being enumerated.
			payPeriods = newPayPeriods;
		}

		/// <summary>
		/// Removes the given plan time from all pay periods
		/// </summary>
		/// <param name="planToRemoveScope"></param>
		/// <param name="payPeriods"></param>
		private void removeAbsencePeriods(IList<string> planToRemoveScope, ref SortedDictionary<string, PayPeriod> payPeriods)
		{
			// Cuts the given time from each pay period in place and rebuilds the dictionary
			// without the periods for which RemoveTimePeriods returns false; building a new
			// dictionary avoids changing the one being enumerated.
			SortedDictionary<string, PayPeriod>.Enumerator enumerator = payPeriods.GetEnumerator();
			SortedDictionary<string, PayPeriod> newPayPeriods = new SortedDictionary<string, PayPeriod>();
			while (enumerator.MoveNext())
			{
				string key = enumerator.Current.Key;
				PayPeriod period = enumerator.Current.Value;
				if (period.RemoveTimePeriods(planToRemoveScope))
					newPayPeriods.Add(key, period);
			}
			payPeriods = newPayPeriods;
		}

		// "timeString" may be a list of work registrations so don't touch (split breaks) it until in splitAddNormalPayPeriod
		private void splitAddPayPeriods(string timeString, IList<string> planTimeStrings,
			DateTime date, DataRow holidayRow, SalaryInfo salaryInfo, bool oneTypeOnly, PayPeriodTypes payPeriodType,
			ref SortedDictionary<string, PayPeriod> payPeriods, ref IList<string> periodTimeStrings, bool isMinusTime)
		{
			// Zero time strings create no periods; anything else is parsed and handed to the
			// column overload.
			if (!CommonFunctions.IsZeroTimeString(timeString))
			{
				TimeStringCol timeStringCol = new TimeStringCol(timeString);
				splitAddPayPeriods(timeStringCol, planTimeStrings, date, holidayRow, salaryInfo, oneTypeOnly, payPeriodType, ref payPeriods,
					ref periodTimeStrings, isMinusTime);
			}
		}

		// "timeStrings" usually is timetraces and not planned time so we don't touch (split breaks) it until in splitAddNormalPayPeriod
		private void splitAddPayPeriods(IList<string> timeStrings, IList<string> planTimeStrings,
			DateTime date, DataRow holidayRow, SalaryInfo salaryInfo, bool oneTypeOnly, PayPeriodTypes payPeriodType,
			ref SortedDictionary<string, PayPeriod> payPeriods, ref IList<string> periodTimeStrings, bool isMinusTime)
		{
			// Builds one column from the list so the core overload matches all pieces together.
			TimeStringCol timeStringCol = TimeStringCol.FromTimeStringList(timeStrings);
			splitAddPayPeriods(timeStringCol, planTimeStrings, date, holidayRow, salaryInfo, oneTypeOnly, payPeriodType, ref payPeriods,
				ref periodTimeStrings, isMinusTime);
		}

		/// <summary>
		/// Matches the time against each rule definition row, only of payPeriodType when
		/// oneTypeOnly is set, and adds the matched pieces to pay periods keyed by rule and hour.
		/// timeStrings goes by ref into every PeriodOverlaps call, so a row can change what the
		/// following rows are offered. Each matched piece is also appended to periodTimeStrings,
		/// which callers use to keep that time out of later stages; zero length adds nothing.
		/// </summary>
		private void splitAddPayPeriods(TimeStringCol timeStringCol, IList<string> planTimeStrings,
			DateTime date, DataRow holidayRow, SalaryInfo salaryInfo, bool oneTypeOnly, PayPeriodTypes payPeriodType,
			ref SortedDictionary<string, PayPeriod> payPeriods, ref IList<string> periodTimeStrings, bool isMinusTime)
		{
			if (timeStringCol.Length > TimeSpan.Zero)
			{
				IList<string> timeStrings = timeStringCol.ToTimeStringList(true);
				DataRow[] rows = oneTypeOnly ? salaryInfo.GetRuleDefRows(payPeriodType) : salaryInfo.GetRuleDefRows();
				// Special-day and weekday rule presence is checked once for the date and type and
				// given to every row's overlap test.
				bool hasSpecialDayRule = salaryInfo.HasSpecialDayRule(date, payPeriodType);
				bool hasWeekDayRule = salaryInfo.HasWeekDayRule(date, payPeriodType);
				foreach (DataRow row in rows)
				{
					IList<string> registeredTimeStrings;
					if (RuleDefs.PeriodOverlaps(row, planTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref timeStrings, out registeredTimeStrings))
					{
						IList<double> dayHours;
						// dayHours comes from the rule row; SplitToStartHourPeriods splits the
						// matched pieces by it, and group idxDay pairs with dayHours[idxDay] to
						// form the key, so one rule can yield several periods with different keys.
						RuleDefs.HasTimeDependentTariff(row, out dayHours);
						IList<string>[] timeStringsDayArr = TimeStringCol.SplitToStartHourPeriods(registeredTimeStrings, dayHours);
						for (int idxDay = 0; idxDay < timeStringsDayArr.Length; idxDay++)
						{
							IList<string> dayTimeStrings = timeStringsDayArr[idxDay];
							double dayHour = dayHours[idxDay];
							string key = RuleDefs.GetSortedKey(row, dayHour);
							foreach (string timeString in dayTimeStrings)
							{
								// Pieces with the same rule and hour merge into one period; the
								// first piece creates it and fixes its flags.
								if (payPeriods.ContainsKey(key))
								{
									payPeriods[key].AddTimePeriod(timeString);
								}
								else
								{
									PayPeriod period = new PayPeriod(timeString, row, dayHour);
									period.IsMinusTime = isMinusTime;
									// Non-Normal periods get ZeroIndex when the salary has
									// PayExtra off; they are still created so their time is
									// recorded and claimed.
									if (period.Type != PayPeriodTypes.Normal && salaryInfo.PayExtra == false)
									{
										period.ZeroIndex = true;
									}

									FlexRuleAddToTBValues addToTimebank = salaryInfo.GetAddToTimebankValue(date);
									// UT is added to the time bank only with Both. OT is
									// added with any setting except None.
									if ((period.Type == PayPeriodTypes.UT && addToTimebank == FlexRuleAddToTBValues.Both) ||
										(period.Type == PayPeriodTypes.OT && addToTimebank != FlexRuleAddToTBValues.None))
									{
										period.AddToTimebank = true;
									}
									payPeriods.Add(key, period);
								}
								// Recorded for every matched piece, merged or new, so later stages
								// cut it.
								periodTimeStrings.Add(timeString);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Split more time periods
		/// </summary>
		/// <param name="timeString">the registered time</param>
		/// <param name="agreed">the agreed time</param>
		/// <param name="otPeriodTimeStrings">periods with OT</param>
		/// <param name="date"></param>
		/// <param name="isHoliday">if holiday</param>
		/// <param name="salaryInfo">salary</param>
		/// <param name="payPeriods">period to add</param>
		/// <returns>the more time periods</returns>
		private IList<string> splitAddMoreTimePayPeriod(string timeString, string agreed, IList<string> otPeriodTimeStrings,
			DateTime date, bool isHoliday, SalaryInfo salaryInfo, ref SortedDictionary<string, PayPeriod> payPeriods, bool isMinusTime)
		{
			// Pays registered time outside the agreed time as more time when the salary's rule for
			// the date says so, after breaks are aligned, unworked agreed time has absorbed
			// registered time and OT is taken out. Returns the pieces so the Normal stage can
			// exclude them, or null when nothing qualifies. Empty salary info, zero time or
			// invalid strings also give null.
			if (!CommonFunctions.IsZeroTimeString(timeString) && !salaryInfo.IsEmpty)
			{
				DataRow moreTimeRow;
				bool HasMoretime = salaryInfo.ShouldUseMoreTime(date, out moreTimeRow);
				if (HasMoretime == true)
				{
					TimeStringCol timeStringCol = new TimeStringCol(timeString);
					if (timeStringCol.IsValid)
					{
						TimeStringCol agreedTimeStringCol = new TimeStringCol(agreed);
						if (agreedTimeStringCol.IsValid)
						{
							TimeStringCol agreedBreaks = agreedTimeStringCol.GetBreaks();
							// GetBreaks(agreedBreaks) takes the registered breaks related to the
							// agreed ones; cutting them from both registered and agreed time keeps
							// taken breaks out of the comparison.
							TimeStringCol registeredTimeStringCol = timeStringCol.GetBreaks(agreedBreaks);
							timeStringCol = timeStringCol.CutBreaks(agreedBreaks);
							agreedTimeStringCol = agreedTimeStringCol.CutBreaks(registeredTimeStringCol);
							// After the overlap is removed from both sides, agreed time left
							// unworked consumes, through Eat, registered time outside the
							// agreement, so work moved within the agreed length is not all counted
							// as more time.
							TimeStringCol.RemoveIntersections(ref agreedTimeStringCol, ref timeStringCol);
							if (agreedTimeStringCol.Length > TimeSpan.Zero && timeStringCol.Length > TimeSpan.Zero)
							{
								agreedTimeStringCol.Eat(ref timeStringCol);
							}
							if (otPeriodTimeStrings != null)
							{
								timeStringCol = timeStringCol.CutTimeStrings(otPeriodTimeStrings);
							}
							if (timeStringCol.Length > TimeSpan.Zero)
							{
								IList<string> moreTimePeriods = timeStringCol.ToTimeStringList(true);
								PayPeriod moretimePeriod = new PayPeriod(moreTimePeriods, moreTimeRow);
								moretimePeriod.IsMinusTime = isMinusTime;	// include minustime status to paytype
								// Fixed key, so one call adds at most one more-time period; the
								// key must not be present yet, since Add throws on a duplicate. It
								// sits beside the Normal key "00_00000".
								string key = "00_00001";
								payPeriods.Add(key, moretimePeriod);
								return moreTimePeriods;
							}
						}
					}
				}     
			}
			return null;
		}

		/// <summary>
		/// Split ShiftRole periods
		/// </summary>
		/// <param name="timeString"></param>
		/// <param name="agreed"></param>
		/// <param name="otPeriodTimeStrings"></param>
		/// <param name="date"></param>
		/// <param name="salaryInfo"></param>
		/// <param name="payPeriods"></param>
		/// <returns>the shiftrole periods</returns>
		private IList<string> splitAddShiftRolePayPeriod(string timeString, string agreed, 
			IList<string> otPeriodTimeStrings,
			DateTime date, bool isHoliday, SalaryInfo salaryInfo, ref SortedDictionary<string, PayPeriod> payPeriods, bool isMinusTime,
			out IList<string> otherSumShiftRolePeriods)
		{
			// Scans the raw pieces of the time string for configured shift-role marks and adds one
			// ShiftRole period per marked piece. The tariff comes from the salary's shift-rule pay
			// when it parses, otherwise it is a zero, non-percentage, non-other-sum tariff with
			// the bare role name. Returns all marked pieces, while otherSumShiftRolePeriods gets
			// only those with an other-sum tariff.
			TimeStringCol timeStringCol = new TimeStringCol(timeString);
			IList<string> shiftRoleMarkedTimeStrings = timeStringCol.ToTimeStringList(false);
			IList<string> uncheckedPeriodTimeStrings = new List<string>();
			otherSumShiftRolePeriods = new List<string>();
			foreach (string timeCheckString in shiftRoleMarkedTimeStrings)
			{
				string srMark, srName; //shiftRole name and mark
				if (startsWithShiftRoleMark(timeCheckString, Configuration.ShiftRoleTimeStringMarks, out srMark, out srName))
				{
					string srPay;
					TariffDef srTariff;
					string name;
					if (salaryInfo.HasShiftRulePay(srMark, out srPay) && TariffDef.TryParse(srPay, false, out srTariff))
					{
						// Example: role name R with a tariff shown as T gives the period name "R
						// (T)".
						name = string.Format("{0} ({1})", srName, srTariff.GetTariffString());
					}
					else
					{
						srTariff = new TariffDef();
						srTariff.Tariff = 0;
						srTariff.IsProcentage = false;
						srTariff.IsOtherSum = false;
						name = srName;
					}
					// Each marked piece must give a distinct sorted key, since Add throws on a
					// duplicate.
					PayPeriod period = PayPeriod.BuildShiftRolePeriod(timeCheckString, PayPeriodTypes.ShiftRole, name, srTariff);
					// pay shiftrole even if holiday
					payPeriods.Add(period.GetSortedKey(), period);
					uncheckedPeriodTimeStrings.Add(timeCheckString);
					if (srTariff.IsOtherSum)
						otherSumShiftRolePeriods.Add(timeCheckString);
				}
			}
			return uncheckedPeriodTimeStrings;
		}

		/// <summary>
		/// Returns the first mark, in dictionary enumeration order, that the time string starts
		/// with, ignoring case, plus its configured name; if marks share a prefix the first one
		/// enumerated wins. Both outs are null when nothing matches.
		/// </summary>
		private static bool startsWithShiftRoleMark(string timeString, IDictionary<string, string> shiftRoleTimeStringMarkDictionary, out string shiftRoleMark, out string shiftRoleName)
		{
			shiftRoleMark = null;
			shiftRoleName = null;
			IEnumerator<KeyValuePair<string, string>> enumerator = shiftRoleTimeStringMarkDictionary.GetEnumerator();
			bool foundShiftRoleMark = false;
			while (!foundShiftRoleMark && enumerator.MoveNext())
			{
				foundShiftRoleMark = timeString.StartsWith(enumerator.Current.Key.ToString(), StringComparison.InvariantCultureIgnoreCase);
				if (foundShiftRoleMark)
				{
					shiftRoleMark = enumerator.Current.Key;
					shiftRoleName = enumerator.Current.Value;
				}
			}
			return foundShiftRoleMark;
		}

		private void splitAddNormalPayPeriod(string timeString, string planned, TimeStringCol absenceTime, IList<string> moreTimePeriods,
			IList<string> shiftRolePeriods, IList<string> otherSumShiftRolePeriods,
			IList<string> periodTimeStrings, DateTime date, bool isHoliday, SalaryInfo salaryInfo,
			ref SortedDictionary<string, PayPeriod> payPeriods, bool isMinusTime)
		{
			// Adds the time left after breaks, more time, shift roles and already claimed periods
			// to the single Normal period under key "00_00000", merging when it exists. A holiday
			// with monthly pay creates or extends it even when no time is left. Zero or invalid
			// time or plan, or empty salary info, adds nothing.
			if (!CommonFunctions.IsZeroTimeString(timeString) && !salaryInfo.IsEmpty)
			{
				TimeStringCol timeStringCol = new TimeStringCol(timeString);
				if (timeStringCol.IsValid)
				{
					TimeStringCol planTimeStringCol = new TimeStringCol(planned);
					if (planTimeStringCol.IsValid)
					{
						if (absenceTime != null && absenceTime.Length > TimeSpan.Zero)
						{
							// With absences, a break of the time's own break length is placed
							// ending where the earliest absence starts, so it is taken from worked
							// time. Example: a 30-minute break and absence from 12:00 give the
							// break 11:30-12:00.
							string breakTimeString = CommonFunctions.BuildTimeString(absenceTime.MinStartTime - timeStringCol.BreakLength, absenceTime.MinStartTime, TimeSpan.Zero);
							timeStringCol = timeStringCol.CutBreaks(new TimeStringCol(breakTimeString));
						}
						else
						{
							// Without absences the planned breaks are cut instead.
							timeStringCol = timeStringCol.CutBreaks(planTimeStringCol.GetBreaks());
						}

						if (moreTimePeriods != null && moreTimePeriods.Count > 0)
						{
							timeStringCol = timeStringCol.CutTimeStrings(moreTimePeriods);
						}

						// shiftrole strings do not contain (already splitted) breaks
						if (shiftRolePeriods != null && shiftRolePeriods.Count > 0)
						{
							// Under FullNormalTime only other-sum shift-role time is removed, so
							// other shift roles are paid on top of full Normal time.
							if (!Configuration.Options.FullNormalTime)
							{
								timeStringCol = timeStringCol.CutTimeStrings(shiftRolePeriods);
							}
							else
							{
								timeStringCol = timeStringCol.CutTimeStrings(otherSumShiftRolePeriods);
							}
						}

						// Time claimed by earlier stages is cut unless FullNormalTime is set, in
						// which case it stays inside Normal time too.
						if (!Configuration.Options.FullNormalTime && periodTimeStrings != null)
						{
							timeStringCol = timeStringCol.CutTimeStrings(periodTimeStrings);
						}

						IList<string> normalTimePeriods = timeStringCol.ToTimeStringList(true);
						if (normalTimePeriods.Count > 0 || (isHoliday && salaryInfo.IsMonthlyPay))
						{
							// normal period has key 00_00000
							string key = "00_00000";
							if (payPeriods.ContainsKey(key))
							{
								PayPeriod period = payPeriods[key];
								period.AddTimePeriods(normalTimePeriods);
								payPeriods[key] = period;
							}
							else
							{
								PayPeriod period = new PayPeriod(normalTimePeriods, PayPeriodTypes.Normal, "Normal");
								period.IsMinusTime = isMinusTime;	// include minustime status to paytype
								payPeriods.Add(key, period);
							}
						}
					}
				}
			}
		}

		private void findAbsenceScopes(ref string agreedTimeString, ref string planTimeString, out IList<string> planToRemoveScope,
			DateTime date, DataRow holidayRow, DataRow[] absenceRows, AbsenceReasons absenceReasons, out IDictionary<DataRow, IList<string>> absenceScope)
		{
			// Recomputes the absence scope from plan and agreed time and narrows each row to the
			// time it pays. It rewrites planTimeString to the break-cut plan minus absence-action
			// time and agreedTimeString to agreed time minus paid absence, and returns as
			// planToRemoveScope the absence-action time not covered by paid absence, inside the
			// plan and beyond it. With no absence rows both outs are empty and the strings are
			// left unchanged.
			if (absenceRows != null && absenceRows.Length > 0)
			{
				TimeStringCol agreedTimeBreaks = new TimeStringCol(agreedTimeString);
				TimeStringCol agreedTimeCol = agreedTimeBreaks.CutBreaks();

				TimeStringCol planTimeCol = new TimeStringCol(planTimeString);
				TimeStringCol planTimeBreaks = planTimeCol.CutBreaks(agreedTimeBreaks.GetBreaks());
				TimeStringCol origPlanTimeCol = planTimeBreaks.GetClone();
				TimeStringCol agreedTimeCloneCol = agreedTimeCol.GetClone();
				TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimeCloneCol);

				IList<string> timeStrings;
				// Holiday status here comes from the length of the holiday time, so a holiday row
				// giving no holiday time uses the non-holiday rules.
				bool isHoliday = holidayTimeCol != null && holidayTimeCol.Length > TimeSpan.Zero;
				absenceScope = Absences.GetAbsenceScope(absenceRows, absenceReasons, date, planTimeCol, agreedTimeBreaks, isHoliday, holidayRow, out timeStrings);
				
				TimeStringCol totalAbsenceCol;
				if (isHoliday)
				{
					totalAbsenceCol = getHolidayPayAbsence(ref absenceScope, planTimeBreaks, agreedTimeCol, holidayTimeCol);
				}
				else
				{
					totalAbsenceCol = getPayAbsence(ref absenceScope, planTimeBreaks, agreedTimeCol);
				}

				planTimeCol = planTimeBreaks.CutTimeStrings(timeStrings);
				planTimeString = planTimeCol.ToString();
				// Agreed time loses only the paid absence, while the plan above loses all
				// absence-action time.
				agreedTimeCol = agreedTimeCol.CutTimeStrings(totalAbsenceCol.ToTimeStringList(false));
				agreedTimeString = agreedTimeCol.ToString();

				TimeStringCol planToRemove = origPlanTimeCol.CutTimeStrings(totalAbsenceCol);
				TimeStringCol newPlanTimeCol = planToRemove.CutTimeStrings(planTimeCol);
				TimeStringCol timesCol = TimeStringCol.FromTimeStringList(timeStrings);
				// the absence plan time from the absence action may be longer than the absence reasons due to OT adjustments
				newPlanTimeCol = newPlanTimeCol.Join(timesCol.CutTimeStrings(totalAbsenceCol));
				planToRemoveScope = newPlanTimeCol.ToTimeStringList(false);

				return;
			}
			absenceScope = new Dictionary<DataRow, IList<string>>();
			planToRemoveScope = new List<string>();
		}

		private TimeStringCol getPayAbsence(ref IDictionary<DataRow, IList<string>> absenceScope, TimeStringCol plan, TimeStringCol agreement)
		{
			// Narrows each absence row to what it pays on a non-holiday. Rest-of-day rows keep
			// everything; part-of-day rows keep everything with PayOverAgreed, else only the part
			// inside agreed time; other rows keep the part inside the plan, limited further to
			// agreed time without PayOverAgreed. Rows left with nothing are dropped, and the union
			// of kept time is returned. Example: absence 06:00-18:00, plan 07:00-17:00, agreed
			// 08:00-16:00, no PayOverAgreed keeps 08:00-16:00.
			IDictionary<DataRow, IList<string>> newAbsenceScope = new Dictionary<DataRow, IList<string>>();
			IEnumerator<KeyValuePair<DataRow, IList<string>>> enumerator = absenceScope.GetEnumerator();
			IList<string> allAbsences = new List<string>();
			while (enumerator.MoveNext())
			{
				DataRow absenceRow = enumerator.Current.Key;
				IList<string> currentAbsenceTSList = enumerator.Current.Value;
				bool isRestOfDay = Absences.IsRestOfDay(absenceRow);
				bool isPartOfDay = Absences.IsPartOfDay(absenceRow);
				bool payOverAgreed = Absences.PayOverAgreed(absenceRow);

				if (isRestOfDay)
				{
					newAbsenceScope.Add(absenceRow, currentAbsenceTSList);
					foreach (string timeString in currentAbsenceTSList)
					{
						allAbsences.Add(timeString);
					}
				}
				else if (isPartOfDay)
				{
					if (payOverAgreed)
					{
						newAbsenceScope.Add(absenceRow, currentAbsenceTSList);
						foreach (string timeString in currentAbsenceTSList)
						{
							allAbsences.Add(timeString);
						}
					}
					else
					{
						TimeStringCol currentAbsenceTimeString = TimeStringCol.FromTimeStringList(currentAbsenceTSList);
						IList<string> absTSIntersectAgrList;
						if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, agreement, out absTSIntersectAgrList))
						{
							newAbsenceScope.Add(absenceRow, absTSIntersectAgrList);
							foreach (string timeString in absTSIntersectAgrList)
							{
								allAbsences.Add(timeString);
							}
						}
					}
				}
				else
				{
					TimeStringCol currentAbsenceTimeString = TimeStringCol.FromTimeStringList(currentAbsenceTSList);
					TimeStringCol planTSColNoBreaks = plan.GetClone();
					// Break lengths are zeroed on clones, so the intersections use the full spans
					// and the caller's plan and agreement keep their breaks.
					planTSColNoBreaks.SetBreakLength(TimeSpan.Zero);
					TimeStringCol agrTSColNoBreaks = agreement.GetClone();
					agrTSColNoBreaks.SetBreakLength(TimeSpan.Zero);
					IList<string> absTSIntersectPlanList;
					if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, planTSColNoBreaks, out absTSIntersectPlanList))
					{
						if (payOverAgreed)
						{
							newAbsenceScope.Add(absenceRow, absTSIntersectPlanList);
							foreach (string timeString in absTSIntersectPlanList)
							{
								allAbsences.Add(timeString);
							}
						}
						else
						{
							TimeStringCol absenceTimeCol = TimeStringCol.FromTimeStringList(absTSIntersectPlanList);
							IList<string> absTSIntersectAgrList;
							if (TimeStringCol.TimesIntersect(absenceTimeCol, agrTSColNoBreaks, out absTSIntersectAgrList))
							{
								newAbsenceScope.Add(absenceRow, absTSIntersectAgrList);
								foreach (string timeString in absTSIntersectAgrList)
								{
									allAbsences.Add(timeString);
								}
							}
						}
					}
				}
			}
			absenceScope = newAbsenceScope;
			return TimeStringCol.FromTimeStringList(allAbsences);
		}

		private TimeStringCol getHolidayPayAbsence(ref IDictionary<DataRow, IList<string>> absenceScope, TimeStringCol plan, TimeStringCol agreement, TimeStringCol holiday)
		{
			// Same narrowing on a holiday, except for rows that are neither rest-of-day nor
			// part-of-day. Those always keep the part inside agreed holiday time, and then add the
			// part inside the plan with PayOverAgreed, or else the part inside both plan and
			// agreement outside holiday time. addAbsScope merges these per row, so one row can
			// collect time from both steps.
			IDictionary<DataRow, IList<string>> newAbsenceScope = new Dictionary<DataRow, IList<string>>();
			IEnumerator<KeyValuePair<DataRow, IList<string>>> enumerator = absenceScope.GetEnumerator();
			IList<string> allAbsences = new List<string>();
			while (enumerator.MoveNext())
			{
				DataRow absenceRow = enumerator.Current.Key;
				bool payOverAgreed = Absences.PayOverAgreed(absenceRow);
				bool isRestOfDay = Absences.IsRestOfDay(absenceRow);
				bool isPartOfDay = Absences.IsPartOfDay(absenceRow);

				IList<string> currentAbsenceTSList = enumerator.Current.Value;

				if (isRestOfDay)
				{
					newAbsenceScope.Add(absenceRow, currentAbsenceTSList);
					foreach (string timeString in currentAbsenceTSList)
					{
						allAbsences.Add(timeString);
					}
				}
				else if (isPartOfDay)
				{
					if (payOverAgreed)
					{
						newAbsenceScope.Add(absenceRow, currentAbsenceTSList);
						foreach (string timeString in currentAbsenceTSList)
						{
							allAbsences.Add(timeString);
						}
					}
					else
					{
						TimeStringCol currentAbsenceTimeString = TimeStringCol.FromTimeStringList(currentAbsenceTSList);
						IList<string> absTSIntersectAgrList;
						if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, agreement, out absTSIntersectAgrList))
						{
							newAbsenceScope.Add(absenceRow, absTSIntersectAgrList);
							foreach (string timeString in absTSIntersectAgrList)
							{
								allAbsences.Add(timeString);
							}
						}
					}
				}
				else
				{
					TimeStringCol currentAbsenceTimeString = TimeStringCol.FromTimeStringList(currentAbsenceTSList);
					IList<string> agrIntersectHolidayList;
					TimeStringCol agrIntersectHolidayTimeCol;
					// The boolean results here are not needed, because addAbsScope skips null or
					// empty lists.
					TimeStringCol.TimesIntersect(agreement, holiday, out agrIntersectHolidayList);
					agrIntersectHolidayTimeCol = TimeStringCol.FromTimeStringList(agrIntersectHolidayList);
					IList<string> absIntersectAgrHolidayList;
					TimeStringCol.TimesIntersect(currentAbsenceTimeString, agrIntersectHolidayTimeCol, out absIntersectAgrHolidayList);
					addAbsScope(absIntersectAgrHolidayList, absenceRow, ref newAbsenceScope, ref allAbsences);

					if (payOverAgreed)
					{
						IList<string> absTSIntersectPlanList;
						TimeStringCol.TimesIntersect(currentAbsenceTimeString, plan, out absTSIntersectPlanList);
						addAbsScope(absTSIntersectPlanList, absenceRow, ref newAbsenceScope, ref allAbsences);
					}
					else
					{
						TimeStringCol planNoHoliday = plan.CutTimeStrings(holiday);
						IList<string> absTSIntersecPlanNoHolidayList;
						IList<string> absTSIntersectAgrNoHolidayList;
						if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, planNoHoliday, out absTSIntersecPlanNoHolidayList))
						{
							TimeStringCol agreedNoHolidayCol = agreement.CutTimeStrings(holiday);
							TimeStringCol absTSIntCol = TimeStringCol.FromTimeStringList(absTSIntersecPlanNoHolidayList);
							TimeStringCol.TimesIntersect(absTSIntCol, agreedNoHolidayCol, out absTSIntersectAgrNoHolidayList);
						}
						else
						{
							// An empty list, not null, so addAbsScope below always gets a value.
							absTSIntersectAgrNoHolidayList = new List<string>();
						}
						addAbsScope(absTSIntersectAgrNoHolidayList, absenceRow, ref newAbsenceScope, ref allAbsences);
					}
				}
			}
			absenceScope = newAbsenceScope;
			return TimeStringCol.FromTimeStringList(allAbsences);
		}

		/// <summary>
		/// Adds a row's pieces to the scope and to the all-absences list. The first call stores the
		/// given list object as the row's value and later calls append into that stored list, so
		/// the list passed first also receives the later pieces. Null or empty lists change
		/// nothing.
		/// </summary>
		private void addAbsScope(IList<string> absTSList, DataRow absenceRow, ref IDictionary<DataRow, IList<string>> newAbsenceScope, ref IList<string> allAbsences)
		{
			if (absTSList != null && absTSList.Count > 0)
			{
				IList<string> newDRow = null;
				if (!newAbsenceScope.ContainsKey(absenceRow))
				{
					newAbsenceScope.Add(absenceRow, absTSList);
				}
				else
				{
					newDRow = newAbsenceScope[absenceRow];
				}
				foreach (string timeString in absTSList)
				{
					allAbsences.Add(timeString);
					if (newDRow != null)
						newDRow.Add(timeString);
				}
			}
		}

		private void findRegAbsenceScopes_old(ref string agreedTimeString, string planTimeString, ref string regTimeString, out IList<string> regsToRemoveScope,
			DateTime date, DataRow holidayRow, DataRow[] absenceRows, AbsenceReasons absenceReasons, out IDictionary<DataRow, IList<string>> absenceScope)
		{
			if (absenceRows != null && absenceRows.Length > 0)
			{
				TimeStringCol agreedTimeBreaks = new TimeStringCol(agreedTimeString);
				TimeStringCol breaksFromAgreed = agreedTimeBreaks.GetBreaks();
				TimeStringCol agreedTimeCol = agreedTimeBreaks.CutBreaks();

				TimeStringCol planTimeCol = new TimeStringCol(planTimeString);
				TimeStringCol regTimeBreaks = new TimeStringCol(regTimeString);
				TimeStringCol regTimeCol = regTimeBreaks.CutBreaks(breaksFromAgreed);
				TimeStringCol agreedTimeCloneCol = agreedTimeCol.GetClone();
				TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimeCloneCol);
				bool isHoliday = holidayTimeCol != null && holidayTimeCol.Length > TimeSpan.Zero;

				TimeStringCol regMinusPayAbsence = agreedTimeBreaks.CutTimeStrings(regTimeCol);

				TimeStringCol splitRegMinusPayAbsence;
				TimeStringCol breaksFromRegTime;
				IList<string> breaksIntersecRegList;
				if (TimeStringCol.TimesIntersect(breaksFromAgreed, regTimeCol, out breaksIntersecRegList))
				{
					breaksFromRegTime = TimeStringCol.FromTimeStringList(breaksIntersecRegList);
					regMinusPayAbsence.SetBreakLength(breaksFromRegTime.Length);
					splitRegMinusPayAbsence = regMinusPayAbsence.CutBreaks(breaksFromRegTime);
				}
				else
				{
					splitRegMinusPayAbsence = regMinusPayAbsence;
				}

				IList<string> timeStrings;
				absenceScope = Absences.GetRegAbsenceScope(absenceRows, absenceReasons, date, regTimeBreaks, planTimeCol, agreedTimeBreaks, isHoliday, holidayRow, out timeStrings);

				regMinusPayAbsence = splitRegMinusPayAbsence.CutTimeStrings(timeStrings);
				regTimeString = regMinusPayAbsence.ToString();

				TimeStringCol totalAbsenceCol = getRegPayAbsence(ref absenceScope, regTimeCol, agreedTimeCol);
						
				timeStrings = totalAbsenceCol.ToTimeStringList(false);
				agreedTimeBreaks = agreedTimeCol.CutTimeStrings(timeStrings);
				agreedTimeString = agreedTimeBreaks.ToString();

				regsToRemoveScope = splitRegMinusPayAbsence.CutTimeStrings(totalAbsenceCol).CutTimeStrings(regMinusPayAbsence).ToTimeStringList(false);

				return;
			}
			absenceScope = new Dictionary<DataRow, IList<string>>();
			regsToRemoveScope = new List<string>();
		}

		private void findRegAbsenceScopes(ref string agreedTimeString, ref string planTimeString, ref string regTimeString, out IList<string> planToRemoveScope,
			DateTime date, DataRow holidayRow, DataRow[] absenceRows, AbsenceReasons absenceReasons, out IDictionary<DataRow, IList<string>> absenceScope)
		{
			// Registered-time counterpart of findAbsenceScopes: the scope comes from
			// GetRegAbsenceScope with registered time, and the non-holiday narrowing gets the plan
			// and agreed time with their breaks, where findAbsenceScopes passes break-cut ones.
			// The outputs follow the same rules; regTimeString is passed by ref but only read.
			if (absenceRows != null && absenceRows.Length > 0)
			{
				TimeStringCol agreedTimeBreaks = new TimeStringCol(agreedTimeString);
				TimeStringCol agreedTimeCol = agreedTimeBreaks.CutBreaks();

				TimeStringCol planTimeCol = new TimeStringCol(planTimeString);
				TimeStringCol planTimeBreaks = planTimeCol.CutBreaks(agreedTimeBreaks.GetBreaks());
				TimeStringCol origPlanTimeCol = planTimeBreaks.GetClone();
				TimeStringCol agreedTimeCloneCol = agreedTimeCol.GetClone();
				TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimeCloneCol);

				TimeStringCol regTimeCol = new TimeStringCol(regTimeString);

				IList<string> timeStrings;
				bool isHoliday = holidayTimeCol != null && holidayTimeCol.Length > TimeSpan.Zero;
				absenceScope = Absences.GetRegAbsenceScope(absenceRows, absenceReasons, date, regTimeCol, planTimeCol, agreedTimeBreaks, isHoliday, holidayRow, out timeStrings);

				TimeStringCol totalAbsenceCol;
				if (isHoliday)
				{
					totalAbsenceCol = getHolidayPayAbsence(ref absenceScope, planTimeBreaks, agreedTimeCol, holidayTimeCol);
				}
				else
				{
					totalAbsenceCol = getPayAbsence(ref absenceScope, planTimeCol, agreedTimeBreaks);
				}

				planTimeCol = planTimeBreaks.CutTimeStrings(timeStrings);
				planTimeString = planTimeCol.ToString();
				agreedTimeCol = agreedTimeCol.CutTimeStrings(totalAbsenceCol.ToTimeStringList(false));
				agreedTimeString = agreedTimeCol.ToString();

				TimeStringCol planToRemove = origPlanTimeCol.CutTimeStrings(totalAbsenceCol);
				TimeStringCol newPlanTimeCol = planToRemove.CutTimeStrings(planTimeCol);
				TimeStringCol timesCol = TimeStringCol.FromTimeStringList(timeStrings);
				// the absence plan time from the absence action may be longer than the absence reasons due to OT adjustments
				newPlanTimeCol = newPlanTimeCol.Join(timesCol.CutTimeStrings(totalAbsenceCol));
				planToRemoveScope = newPlanTimeCol.ToTimeStringList(false);

				return;
			}
			absenceScope = new Dictionary<DataRow, IList<string>>();
			planToRemoveScope = new List<string>();
		}

		private TimeStringCol getRegPayAbsence(ref IDictionary<DataRow, IList<string>> absenceScope, TimeStringCol reg, TimeStringCol agreement)
		{
			IDictionary<DataRow, IList<string>> newAbsenceScope = new Dictionary<DataRow, IList<string>>();
			IEnumerator<KeyValuePair<DataRow, IList<string>>> enumerator = absenceScope.GetEnumerator();
			IList<string> allAbsences = new List<string>();
			while (enumerator.MoveNext())
			{
				DataRow absenceRow = enumerator.Current.Key;
				bool payOverAgreed = Absences.PayOverAgreed(absenceRow);
				IList<string> currentAbsenceTSList = enumerator.Current.Value;
				TimeStringCol currentAbsenceTimeString = TimeStringCol.FromTimeStringList(currentAbsenceTSList);
				IList<string> absTSIntersectAgrList;
				if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, agreement, out absTSIntersectAgrList) || payOverAgreed)
				{
					if (payOverAgreed)
					{
						IList<string> absTSIntersectRegList;
						if (TimeStringCol.TimesIntersect(currentAbsenceTimeString, reg, out absTSIntersectRegList))
						{
							TimeStringCol joinedAbsAgrAndReg = TimeStringCol.FromTimeStringList(absTSIntersectAgrList).Join(TimeStringCol.FromTimeStringList(absTSIntersectRegList));
							IList<string> newAbsenceTSList = joinedAbsAgrAndReg.ToTimeStringList(true);
							newAbsenceScope.Add(absenceRow, newAbsenceTSList);
							foreach (string timeString in newAbsenceTSList)
							{
								allAbsences.Add(timeString);
							}
						}
						else
						{
							newAbsenceScope.Add(absenceRow, absTSIntersectAgrList);
							foreach (string timeString in absTSIntersectAgrList)
							{
								allAbsences.Add(timeString);
							}
						}
					}
					else
					{
						newAbsenceScope.Add(absenceRow, absTSIntersectAgrList);
						foreach (string timeString in absTSIntersectAgrList)
						{
							allAbsences.Add(timeString);
						}
					}
				}
			}
			absenceScope = newAbsenceScope;
			return TimeStringCol.FromTimeStringList(allAbsences);
		}

		/// <summary>
		/// Finds UT and OT periods in the planned and registered hours.
		/// </summary>
		/// <param name="planned">the planned time, typically agreed time</param>
		/// <param name="registered">Not only registered time but also evaluated regular periods, doesn't have to contain OT periods</param>
		/// <param name="balance">the week balance, whole contract</param>
		/// <param name="utBalance">the week balance, weekly allocation</param>
		/// <param name="otPeriods">list of OT time string periods calculated from planned and registered hours</param> 
		/// <param name="utPeriods"></param>
		/// <param name="planPeriods"></param>
		public void findUTAndOTScopes(string planned, string registered, TimeSpan balance, TimeSpan utBalance,
			out IList<string> otPeriods, out IList<string> utPeriods, out IList<string> planPeriods)
		{
			// String wrapper over the column version; null columns come back as empty lists, so
			// callers always get lists.
			TimeStringCol otCol;
			TimeStringCol utCol;
			TimeStringCol planCol;
			findUTAndOTScopes(new TimeStringCol(planned), new TimeStringCol(registered),
				balance, utBalance, out otCol, out utCol, out planCol);
			otPeriods = (otCol == null ? new List<string>() : otCol.ToTimeStringList(true));
			utPeriods = (utCol == null ? new List<string>() : utCol.ToTimeStringList(true));
			planPeriods = (planCol == null ? new List<string>() : planCol.ToTimeStringList(true));
		}

		/// <summary>
		/// Finds UT and OT periods in the planned and registered hours.
		/// </summary>
		/// <param name="planned">the planned time string, typically agreed time</param>
		/// <param name="registered">Not only registered time but also evaluated regular periods, doesn't have to contain OT periods</param>
		/// <param name="balance">the week balance, whole contract</param>
		/// <param name="utBalance">the week balance, weekly allocation</param>
		/// <param name="otPeriods">list of OT TimeString periods calculated from planned and registered hours</param> 
		/// <param name="utPeriods"></param>
		/// <param name="planPeriods"></param>
		public void findUTAndOTScopes(TimeStringCol planned, TimeStringCol registered, TimeSpan balance, TimeSpan utBalance,
			out TimeStringCol otPeriods, out TimeStringCol utPeriods, out TimeStringCol planPeriods)
		{
			// Decides OT and UT time from the length difference between registered and planned
			// time plus the week balance. OT is placed first in worked breaks and then in
			// registered time beyond the balance-shortened plan; UT is registered time outside
			// planned breaks and OT, limited by utBalance. Invalid input gives three nulls, no OT
			// gives null otPeriods, and utBalance of zero or less gives null utPeriods.
			if (planned.IsValid && registered.IsValid)
			{
				// Example: registered 9h, planned 8h and a 30-minute balance give 1h30 of OT to
				// place; a negative balance can cancel it.
				TimeSpan otHoursCalc = registered.Length - planned.Length + balance;
				TimeSpan otHoursCalcNoBrk = registered.NoBreakLength - planned.NoBreakLength + balance;
				// Positive when fewer break minutes were registered than planned.
				TimeSpan otBreakLengthCalc = planned.BreakLength - registered.BreakLength;
				TimeStringCol plannedBreaks = planned.GetBreaks();
				utPeriods = registered.CutBreaks(plannedBreaks);
				planPeriods = planned.CutBreaks();

				if (otHoursCalc > TimeSpan.Zero)
				{
					// Break and break-free amounts are netted against each other. Example: 1h of
					// break-free OT with 30 minutes more registered break leaves 30 minutes; 30
					// minutes of unused planned break with break-free time 10 minutes short leaves
					// 20 minutes from breaks.
					if (otHoursCalcNoBrk > TimeSpan.Zero && otBreakLengthCalc < TimeSpan.Zero)
						otHoursCalcNoBrk = otHoursCalcNoBrk + otBreakLengthCalc;
					else if (otBreakLengthCalc > TimeSpan.Zero && otHoursCalcNoBrk < TimeSpan.Zero)
						otBreakLengthCalc = otBreakLengthCalc + otHoursCalcNoBrk;
					TimeStringCol fromBreaksOT = null;
					if (otBreakLengthCalc > TimeSpan.Zero)
					{
						// Break OT is placed in registered time inside planned breaks, then
						// adjustBreakOT spreads any rest over the nearest UT time.
						fromBreaksOT = splitOTs(registered.GetBreaks(plannedBreaks), plannedBreaks, otBreakLengthCalc);
						fromBreaksOT = adjustBreakOT(fromBreaksOT, utPeriods);
					}
					TimeStringCol fromNoBreaksOT = null;
					// Break OT leaves the UT candidates before break-free OT is placed from a
					// clone of them, so the two parts do not claim the same minutes.
					utPeriods = utPeriods.CutTimeStrings(fromBreaksOT);
					if (otHoursCalcNoBrk > TimeSpan.Zero)
					{
						TimeStringCol utPeriodsClone = utPeriods.GetClone();
						// The plan is first shortened at its end by the balance, so registered
						// time in that last part of the plan can also become OT.
						TimeStringCol balancedPlanned = applyBalance(planPeriods, balance);
						fromNoBreaksOT = splitOTs(balancedPlanned, utPeriodsClone, otHoursCalcNoBrk);
					}
					otPeriods = TimeStringCol.Join(fromBreaksOT, fromNoBreaksOT);
					utPeriods = utPeriods.CutTimeStrings(otPeriods);
				}
				else
				{
					otPeriods = null;
				}
				if (utBalance > TimeSpan.Zero)
				{
					TimeStringCol utPeriodsClone = utPeriods.GetClone();
					// Shorten changes utPeriods in place; the clone minus the shortened column
					// keeps exactly the time Shorten removed, and that becomes UT.
					utPeriods.Shorten(utBalance);
					utPeriods = utPeriodsClone.CutTimeStrings(utPeriods);
				}
				else
				{
					utPeriods = null;
				}
			}
			else
			{
				utPeriods = null;
				otPeriods = null;
				planPeriods = null;
			}
		}

		private TimeStringCol adjustBreakOT(TimeStringCol breakOT, TimeStringCol registered)
		{
			// Spreads break OT over registered time. Parts of break OT that overlap registered
			// time, as RemoveIntersections returns them, are kept directly; each remaining
			// break-OT piece then repeatedly eats the nearest registered piece, collecting what
			// Eat gives out as overflow, until its length is zero, and used-up registered pieces
			// are dropped. Works on clones, so the inputs are unchanged.
			IList<TimeString> outTS = new List<TimeString>();
			IList<TimeString> breakOTTSList = breakOT.GetClone().TimeStrings;
			IList<TimeString> regList = registered.GetClone().TimeStrings;
			IList<TimeString> intersectionsOutList = TimeStringCol.RemoveIntersections(ref breakOTTSList, ref regList);
			foreach (TimeString timeString in intersectionsOutList)
			{
				outTS.Add(timeString);
			}
			foreach (TimeString breakOTTS in breakOTTSList)
			{
				while (breakOTTS.Length > TimeSpan.Zero)
				{
					TimeString smallestDistanceTS = null;
					TimeSpan smallestDistance = TimeSpan.MaxValue;
					foreach (TimeString ts in regList)
					{
						TimeSpan distance = breakOTTS.DistanceTo(ts);
						if (distance < smallestDistance)
						{
							smallestDistanceTS = ts;
							smallestDistance = distance;
						}
					}
					TimeString ovfTS;
					breakOTTS.Eat(ref smallestDistanceTS, out ovfTS);
					outTS.Add(ovfTS);
					if (smallestDistanceTS.Length == TimeSpan.Zero)
					{
						regList.Remove(smallestDistanceTS);
					}
				}
			}
			return new TimeStringCol(outTS);
		}

		private TimeStringCol applyBalance(TimeStringCol planned, TimeSpan balance)
		{
			// Cuts balance worth of time off the end of the plan: pieces sorted by TimeString's
			// ordering are walked from the last, whole pieces are dropped while the balance covers
			// them, and the first longer piece is shortened at its end. Example: 08:00-12:00 and
			// 13:00-17:00 with a 5h balance give 08:00-11:00. A piece exactly as long as the
			// remaining balance is dropped whole, and a balance of zero or less returns the plan
			// unchanged.
			if (balance > TimeSpan.Zero)
			{
				IList<TimeString> outTS = new List<TimeString>();
				TimeString[] plannedArray = new TimeString[planned.TimeStrings.Count];
				planned.TimeStrings.CopyTo(plannedArray, 0);
				Array.Sort<TimeString>(plannedArray);
				for (int i = plannedArray.Length - 1; i >= 0; i--)
				{
					TimeString ts = plannedArray[i];
					if (balance > TimeSpan.Zero)
					{
						if (ts.Length > balance)
						{
							outTS.Add(new TimeString(ts.StartTime, ts.EndTime - balance));
							balance = TimeSpan.Zero;
						}
						else
						{
							balance -= ts.Length;
						}
					}
					else
					{
						outTS.Add(ts);
					}
				}
				return new TimeStringCol(outTS);
			}
			return planned;
		}

		private TimeStringCol splitOTs(TimeStringCol planned, TimeStringCol registered, TimeSpan expectedOT)
		{
			// Places expectedOT of OT in registered time that the plan does not cover. Overlaps
			// are removed from clones of both lists, each leftover plan piece eats its nearest
			// registered pieces until used up, and adjustToExpected takes OT from the registered
			// time left, or from leftover plan time when that is not enough. When registered time
			// starts at zero hours OT is taken from the earliest pieces, otherwise from the
			// latest.
			IList<TimeString> plannedTSList = planned.GetClone().TimeStrings;
			IList<TimeString> registeredTSList = registered.GetClone().TimeStrings;
			TimeStringCol.RemoveIntersections(ref plannedTSList, ref registeredTSList);
			foreach (TimeString ts in plannedTSList)
			{
				// eat closest timestring..
				while (ts.Length > TimeSpan.Zero)
				{
					TimeString smallestDistanceTS = null;
					TimeSpan smallestDistance = TimeSpan.MaxValue;
					foreach (TimeString tsList in registeredTSList)
					{
						TimeSpan distance = ts.DistanceTo(tsList);
						if (distance < smallestDistance)
						{
							smallestDistanceTS = tsList;
							smallestDistance = distance;
						}
					}

					ts.Eat(ref smallestDistanceTS);

					if (smallestDistanceTS.Length == TimeSpan.Zero)
					{
						registeredTSList.Remove(smallestDistanceTS);
					}
				}
			}

			return adjustToExpected(plannedTSList, registeredTSList, expectedOT, registered.MinStartTime == TimeSpan.Zero);

		}

		private TimeStringCol adjustToExpected(IList<TimeString> leftPlanTSs, IList<TimeString> leftRegTSs,
			TimeSpan expectedOT, bool fromBegining)
		{
			// Collects expectedOT from leftover registered pieces in sorted order, forward or
			// backward by fromBegining, taking whole pieces while more OT remains than the piece
			// holds and the tail of the piece that finishes it. Example, backward: 16:00-17:00 and
			// 18:00-20:00 with 2h30 expected give 18:00-20:00 and 16:30-17:00. Any rest comes from
			// leftover plan pieces, latest first, the same way.
			IList<TimeString> otTsList = new List<TimeString>();

			TimeString[] regArray = new TimeString[leftRegTSs.Count];
			leftRegTSs.CopyTo(regArray, 0);
			Array.Sort<TimeString>(regArray);
			int i = fromBegining ? 0 : regArray.Length - 1;
			while (fromBegining ? i < regArray.Length : i >= 0)
			{
				TimeString ts = regArray[i];
				if (expectedOT > ts.Length)
				{
					expectedOT -= ts.Length;
					otTsList.Add(ts);
				}
				else if (expectedOT > TimeSpan.Zero)
				{
					// Even when walking forward, the partial amount is cut from the end of the
					// piece.
					otTsList.Add(new TimeString(ts.EndTime - expectedOT, ts.EndTime));
					expectedOT = TimeSpan.Zero;
				}
				if (expectedOT <= TimeSpan.Zero)
					break;
				i = fromBegining ? i + 1 : i - 1;
			}

			if (expectedOT > TimeSpan.Zero)
			{
				// there is still OT to pay (overlaps with registered time)
				// add to other timestrings
				TimeString[] plannedArray = new TimeString[leftPlanTSs.Count];
				leftPlanTSs.CopyTo(plannedArray, 0);
				Array.Sort<TimeString>(plannedArray);

				for (i = plannedArray.Length - 1; i >= 0; i--)
				{
					TimeString ts = plannedArray[i];
					if (ts.Length > expectedOT)
					{
						otTsList.Add(new TimeString(ts.EndTime - expectedOT, ts.EndTime));
						expectedOT = TimeSpan.Zero;
					}
					else
					{
						otTsList.Add(ts);
						expectedOT -= ts.Length;
					}
					if (expectedOT <= TimeSpan.Zero)
						break;
				}
			}
			return new TimeStringCol(otTsList);
		}

		/// <summary>
		/// Overload without a timebank setting; it passes FlexRuleAddToTBValues.Undefined.
		/// </summary>
		public bool GetDateSalaryInfo(Salaries emplSalaries, DateTime date, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
			out SalaryInfo salaryInfo)
		{
			return GetDateSalaryInfo(emplSalaries, date, ruleSetEditions, ruleDefs, flexRuleSetEditions, FlexRuleAddToTBValues.Undefined, out salaryInfo);
		}
		public bool GetDateSalaryInfo(Salaries emplSalaries, DateTime date, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions,
			FlexRuleAddToTBValues addToTBValue, out SalaryInfo salaryInfo)
		{
			// Builds SalaryInfo from the salary row valid on the date, with the shift-role data of
			// the same Salaries object; without such a row it returns false and the empty
			// SalaryInfo from GetEmptySalInfo, so callers still get a value.
			DataRow salaryRow;
			if (GetDateSalaryRow(emplSalaries, date, out salaryRow))
			{
				salaryInfo = new SalaryInfo(salaryRow, date, ruleSetEditions, ruleDefs, flexRuleSetEditions, emplSalaries.SalaryShiftRoleData, addToTBValue);
				return true;
			}

			salaryInfo = SalaryInfo.GetEmptySalInfo();
			return false;

		}
		public bool GetDateSalaryRow(Salaries emplSalaries, DateTime date, out DataRow salaryRow)
		{
			// A row is valid when its from-date is on or before the date and its to-date is on or
			// after it or null, with dates written as yyyy-MM-dd literals in the Select filter. If
			// several rows match, the first one Select returns is used.
			DataRow[] rows = emplSalaries.Select(
				string.Format("{0} <= '{1}' AND ({2} >= '{3}' OR {2} Is Null)",
				"SALARY_DATE_FROM", date.ToString("yyyy-MM-dd"), 
				"SALARY_DATE_TO", date.ToString("yyyy-MM-dd")));
			salaryRow = null;
			if (rows.Length > 0)
			{
				salaryRow = rows[0];
				return true;
			}
			return false;
		}

		/// <summary>
		/// Fills new weekBalance and weekUTBalance dictionaries from each agreed-time range in
		/// turn; dates with zero value are left out, and two ranges giving non-zero values for the
		/// same date would make Dictionary.Add throw.
		/// </summary>
		public void GetWeekBalance(IList<AgreedTime> agreedTimes, DataRow agreedPlanRow, DataRow workPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, Hashtable calculatedAgreedWorkedTimes,
			out IDictionary<DateTime, TimeSpan> weekBalance, out IDictionary<DateTime, TimeSpan> weekUTBalance)
		{
			weekBalance = new Dictionary<DateTime, TimeSpan>();
			weekUTBalance = new Dictionary<DateTime, TimeSpan>();
			foreach (AgreedTime agreedTime in agreedTimes)
			{
				updateWeekBalance(agreedTime, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows, absenceReasons, calculatedAgreedWorkedTimes, ref weekBalance, ref weekUTBalance);
			}
		}

		private void updateWeekBalance(AgreedTime emplAgreedTime, DataRow agreedPlanRow, DataRow workPlanRow, Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, Hashtable calculatedAgreedWorkedTimes,
			ref IDictionary<DateTime, TimeSpan> weekBalance, ref IDictionary<DateTime, TimeSpan> weekUTBalance)
		{
			// For one agreed-time range, reads each day's agreed and planned time after cost
			// moves, caps planned hours by day and week rules to get the per-day balance, and
			// repeats the capping against UT rules. Arrays hold one slot per day, both ends
			// included: a Monday to the following Sunday differs by 6 days and gives 7 slots.
			int days = (int)(emplAgreedTime.EndDate - emplAgreedTime.StartDate).TotalDays + 1;
			TimeSpan[] agreed = new TimeSpan[days];
			TimeSpan[] planned = new TimeSpan[days];
			bool[] holidays = new bool[days];
			TimeSpan[] holidayHours = new TimeSpan[days];
			bool containsHolidays = false;
			TimeSpan[] balances;
			TimeSpan agreedTimeSum = TimeSpan.Zero;
			TimeSpan plannedTime = TimeSpan.Zero;
			TimeSpan[] calculatedDayRuleTimes = new TimeSpan[days];
			// TimeSpan.MinValue marks a rule that is not set; later tests compare against it.
			TimeSpan dayRuleTime = emplAgreedTime.DayRuleHours > 0d ? TimeSpan.FromHours(emplAgreedTime.DayRuleHours) : TimeSpan.MinValue;
			// Week rule hours cover the whole cycle. Example: 37.5 hours per week with a 2-week
			// cycle give 75 hours.
			TimeSpan weekRuleTime = emplAgreedTime.WeekRuleHours.Hours > 0d ? TimeSpan.FromHours(emplAgreedTime.WeekRuleHours.Hours * emplAgreedTime.WeeksInCycle) : TimeSpan.MinValue;
			TimeSpan utWeekRuleTime = emplAgreedTime.UTWeekRuleHours.Hours > 0d ? TimeSpan.FromHours(emplAgreedTime.UTWeekRuleHours.Hours * emplAgreedTime.WeeksInCycle) : TimeSpan.MinValue;
			TimeSpan[] maxOTTimes = new TimeSpan[days];
			TimeSpan[] maxUTTimes = new TimeSpan[days];
			// The week rule is raised to at least the UT week rule.
			if (weekRuleTime < utWeekRuleTime)
				weekRuleTime = utWeekRuleTime;
			// DEP_ID is read from workPlanRow without a null check, so a work plan row is required
			// here.
			int depID = (int)workPlanRow["DEP_ID"];
			// adjustRuleHours may replace both week rules and fills calculatedDayRuleTimes per day
			// before the day loop runs.
			adjustRuleHours(depID, calculatedAgreedWorkedTimes, emplAgreedTime.StartDate, emplAgreedTime.EndDate, ref weekRuleTime, ref utWeekRuleTime,
				dayRuleTime, ref calculatedDayRuleTimes);

			// idx starts at -1 and the loop covers one day before and one after the range, so
			// hourDayNightSpecArr[idx+1] fills slots 0 to days+1 while the per-day arrays are
			// filled only for idx 0 to days-1. Example: a 7-day range makes 9 specs, slot 0 for
			// the day before and slot 8 for the day after.
			int idx = -1;
			HourDayNightSpec[] hourDayNightSpecArr = new HourDayNightSpec[days + 2];
			for (DateTime date = emplAgreedTime.StartDate.AddDays(-1); date <= emplAgreedTime.EndDate.AddDays(1); date = date.AddDays(1))
			{
				TimeStringCol agreedTimeCol;
				TimeSpan agreedTime;
				TimeStringCol planTimeCol;
				TimeStringCol planNoBreaks;
				TimeSpan planTime;
				bool isHoliday;
				DataRow holidayRow;
				
				// Null overrides make adjustCostMoveHours use the rows' own time for each date;
				// the neighbouring days outside the range get no cost moves.
				adjustCostMoveHours(emplAgreedTime, date, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows, absenceReasons, 
					null, null, out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out isHoliday, out holidayRow);

				hourDayNightSpecArr[idx + 1] = new HourDayNightSpec(agreedTimeCol, planTimeCol);

				if (idx >= 0 && idx < days)
				{
					agreed[idx] = agreedTime;
					agreedTimeSum += agreed[idx];
					planned[idx] = planTime;
					plannedTime += planTime;
					holidays[idx] = isHoliday;
					// holidayHours holds the non-holiday part of the plan, which
					// balanceDayWeekRule uses as a day cap on holidays.
					holidayHours[idx] = getNoHolidayTime(isHoliday, holidayRow, planTimeCol);
					containsHolidays = containsHolidays ? true : isHoliday;

					IList<string> planNoBreaksTimeStringsDay = planNoBreaks.ToTimeStringList(false);
					// Most hours that OT rules can cover on the day, with the break-free plan
					// given both as plan and registered time; it limits the balance per day later.
					maxOTTimes[idx] = RuleDefs.CountOverlappingTime(emplAgreedTime.RuleDefRows, date,
						planNoBreaksTimeStringsDay, planNoBreaksTimeStringsDay, holidayRow, RuleTypes.OT);
					maxUTTimes[idx] = RuleDefs.CountOverlappingTime(emplAgreedTime.RuleDefRows, date,
						planNoBreaksTimeStringsDay, planNoBreaksTimeStringsDay, holidayRow, RuleTypes.UT);
				}
				idx++;
			}

			// Day rule times are reworked from night and morning hours of neighbouring days before
			// the balancing.
			adjustRuleHoursAccDayNightSpec(hourDayNightSpecArr, ref calculatedDayRuleTimes);

			// planned is capped in place and the cut hours go to balances.
			balanceDayWeekRule(ref planned, out balances, agreed, maxOTTimes,
				agreedTimeSum, dayRuleTime, calculatedDayRuleTimes, weekRuleTime,
				containsHolidays ? holidays : null, holidayHours);
			// weekBalance gets, per day, CommonFunctions.GetArrayDifference of agreed and the
			// capped planned hours, skipping zeros.
			fillWeekBalance(agreed, planned, emplAgreedTime.StartDate, ref weekBalance);
			TimeSpan[] adjustUTHours;
			// plannedTime is the uncapped total, while planned here is already capped by the first
			// pass. UT capping runs on a copy only when the UT week rule exceeds that total, after
			// the rule is clamped to it; otherwise the UT hours are all zero.
			if (utWeekRuleTime > plannedTime)
			{
				utWeekRuleTime = plannedTime;
				adjustUTHours = (TimeSpan[])planned.Clone();
				balanceDayWeekRule(ref adjustUTHours, out balances, agreed, maxUTTimes, agreedTimeSum, dayRuleTime, calculatedDayRuleTimes, utWeekRuleTime,
					containsHolidays ? holidays : null, holidayHours);
			}
			else
			{
				adjustUTHours = new TimeSpan[planned.Length];
			}
			// weekUTBalance is the per-day difference between the capped planned hours and the
			// UT-adjusted ones, again skipping zeros.
			fillWeekBalance(planned, adjustUTHours, emplAgreedTime.StartDate, ref weekUTBalance);
		}

		/// <summary>
		/// On a holiday returns the length left in a clone after GetHolidayTime takes out the
		/// holiday part, or zero when nothing is left; on other days returns the full length.
		/// </summary>
		private TimeSpan getNoHolidayTime(bool isHoliday, DataRow holidayRow, TimeStringCol timeCol)
		{
			if (isHoliday)
			{
				TimeStringCol clonedCol = timeCol.GetClone();
				HolidaysInPeriod.GetHolidayTime(holidayRow, ref clonedCol);
				if (clonedCol == null)
				{
					return TimeSpan.Zero;
				}
				return clonedCol.Length;
			}
			return timeCol.Length;
		}

		/// <summary>
		/// Applies cost-move rules to given agreed and plan strings for a date and writes the moved
		/// strings back only when something moved. The given strings override what the rows hold
		/// for that date, while the rows still supply the holiday row and the neighbouring days'
		/// time.
		/// </summary>
		public bool AdjustCostMoveHours(AgreedTime emplAgreedTime, DateTime date, DataRow agreedPlanRow, DataRow workPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
			ref string agreedTimeString, ref string planTimeString)
		{
			DataRow holidayRow;
			bool isHoliday;
			TimeStringCol originalAgreedTimeCol = new TimeStringCol(agreedTimeString);
			TimeStringCol originalPlanTimeCol = new TimeStringCol(planTimeString);
			TimeSpan agreedTime;
			TimeStringCol agreedTimeCol;
			TimeStringCol planTimeCol;
			TimeStringCol planNoBreaks;
			TimeSpan planTime;
			if (adjustCostMoveHours(emplAgreedTime, date, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows, absenceReasons,
				originalAgreedTimeCol, originalPlanTimeCol, out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out isHoliday, out holidayRow))
			{
				agreedTimeString = agreedTimeCol.ToString(false);
				planTimeString = planTimeCol.ToString(false);
				return true;
			}
			return false;
		}
		private bool adjustCostMoveHours(AgreedTime emplAgreedTime, DateTime date, DataRow agreedPlanRow, DataRow workPlanRow,
					Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
					TimeStringCol originalAgreedTimeCol, TimeStringCol originalPlanTimeCol, 
					out TimeStringCol agreedTimeCol, out TimeSpan agreedTime, out TimeStringCol planTimeCol, 
			out TimeStringCol planNoBreaks, out TimeSpan planTime, out bool isHoliday, out DataRow holidayRow)
		{
			// Loads the date's time, swaps in the non-null overrides and, within the agreed-time
			// range, applies COST_MOVE rules: first today's time matched by any cost-move rule is
			// removed, then time from the day before matched by "+1" rules and from the day after
			// matched by "-1" rules is added. Returns true if any step changed something; outside
			// the range or without cost-move rules the time comes back unchanged.
			bool moved = false;
			getPlanAndAgreedTime(date, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows, absenceReasons, 
				out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out isHoliday, out holidayRow);
			if (originalAgreedTimeCol != null)
			{
				agreedTimeCol = originalAgreedTimeCol;
				agreedTime = agreedTimeCol.Length;
			}
			if (originalPlanTimeCol != null)
			{
				planTimeCol = originalPlanTimeCol;
				planTime = planTimeCol.Length;
			}

			if (date >= emplAgreedTime.StartDate && date <= emplAgreedTime.EndDate)
			{
				DataRow[] costMoveRuleDefRows = RuleDefs.FindRules(emplAgreedTime.RuleDefRows, RuleTypes.COST_MOVE);
				if (costMoveRuleDefRows != null && costMoveRuleDefRows.Length > 0)
				{
					// remove possible move rule in this day
					moved = moveRemoveCost(date, costMoveRuleDefRows, holidayRow, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime);
					// (this day should be moved forward, "+1")
					moved |= moveAddCost(date.AddDays(-1), "+1", costMoveRuleDefRows, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows,
						absenceReasons, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime);
					// (this day should be moved back, "-1")
					moved |= moveAddCost(date.AddDays(1), "-1", costMoveRuleDefRows, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows,
						absenceReasons, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime);
				}
			}
			return moved;
		}

		
		// returns true if something had to be added
		private bool moveAddCost(DateTime date, string ruleParam, DataRow[] costMoveRuleDefRows, DataRow agreedPlanRow, DataRow workPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime)
		{
			// Loads the neighbouring day's time from the same rows and delegates to the column
			// overload.
			DataRow holidayRowMoveDay;
			bool isHoliday;
			TimeStringCol agreedTimeColMoveDay;
			TimeStringCol planTimeColMoveDay;
			TimeStringCol planNoBreaksMoveDay;
			TimeSpan agreedTimeMoveDay;
			TimeSpan planTimeMoveDay;

			getPlanAndAgreedTime(date, agreedPlanRow, workPlanRow, holidayCells, periodAbsenceRows, absenceReasons, 
				out agreedTimeColMoveDay, out agreedTimeMoveDay, out planTimeColMoveDay, out planNoBreaksMoveDay, out planTimeMoveDay, out isHoliday, out holidayRowMoveDay);
			return moveAddCost(date, ruleParam, costMoveRuleDefRows, agreedTimeColMoveDay, planTimeColMoveDay, holidayRowMoveDay, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime);
		}
		// returns true if adjusted
		private bool moveAddCost(DateTime date, string ruleParam, DataRow[] costMoveRuleDefRows, TimeStringCol agreedTimeColMoveDay, TimeStringCol planTimeColMoveDay, DataRow holidayRowMoveDay,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime)
		{
			// For each rule whose PARAMETERS equals ruleParam, the parts of the moving day's plan
			// and agreed time matched by the rule are joined onto the current day's plan,
			// break-free plan and agreed time, and the lengths are updated. All four columns must
			// be valid; the same list is given to PeriodOverlaps as input and by ref, so a match
			// can change what later rules see.
			IList<string> agreedTimeStringsDay = agreedTimeColMoveDay.ToTimeStringList(false);
			IList<string> planTimeStringsDay = planTimeColMoveDay.ToTimeStringList(false);
			bool hasSpecialDayRule = RuleDefs.HasSpecialDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool hasWeekDayRule = RuleDefs.HasWeekDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool addedSomething = false;
			if (agreedTimeColMoveDay.IsValid && agreedTimeCol.IsValid && planTimeColMoveDay.IsValid && planTimeCol.IsValid)
			{
				foreach (DataRow row in costMoveRuleDefRows)
				{
					string currentCostMoveParam = DataHelper.ToString(row["PARAMETERS"]);
					if (currentCostMoveParam == ruleParam)
					{
						IList<string> unneeded;
						if (RuleDefs.PeriodOverlaps(row, planTimeStringsDay, date, hasSpecialDayRule, hasWeekDayRule, holidayRowMoveDay, ref planTimeStringsDay, out unneeded))
						{
							planTimeCol = planTimeCol.Join(unneeded, false);
							planNoBreaks = planNoBreaks.Join(unneeded, false);
							planTime = planTimeCol.Length;
							addedSomething = true;
						}
						if (RuleDefs.PeriodOverlaps(row, agreedTimeStringsDay, date, hasSpecialDayRule, hasWeekDayRule, holidayRowMoveDay, ref agreedTimeStringsDay, out unneeded))
						{
							agreedTimeCol = agreedTimeCol.Join(unneeded, false);
							agreedTime = agreedTimeCol.Length;
							addedSomething = true;
						}
					}
				}
			}
			return addedSomething;
		}

		private bool moveRemoveCost(DateTime date, DataRow[] costMoveRuleDefRows, DataRow holidayRow,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime)
		{
			// Cuts from the day's plan, break-free plan and agreed time every part matched by any
			// cost-move rule, whatever its parameter, and updates the lengths; both columns must
			// be valid or nothing is cut.
			IList<string> agreedTimeStrings = agreedTimeCol.ToTimeStringList(false);
			IList<string> planTimeStrings = planTimeCol.ToTimeStringList(false);
			bool hasSpecialDayRule = RuleDefs.HasSpecialDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool hasWeekDayRule = RuleDefs.HasWeekDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool removedSomething = false;
			if (agreedTimeCol.IsValid && planTimeCol.IsValid)
			{
				foreach (DataRow row in costMoveRuleDefRows)
				{
					IList<string> unneeded;
					if (RuleDefs.PeriodOverlaps(row, planTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref planTimeStrings, out unneeded))
					{
						planTimeCol = planTimeCol.CutTimeStrings(unneeded);
						planNoBreaks = planNoBreaks.CutTimeStrings(unneeded);
						planTime = planTimeCol.Length;
						removedSomething = true;
					}
					if (RuleDefs.PeriodOverlaps(row, agreedTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref agreedTimeStrings, out unneeded))
					{
						agreedTimeCol = agreedTimeCol.CutTimeStrings(unneeded);
						agreedTime = agreedTimeCol.Length;
						removedSomething = true;
					}
				}
			}
			return removedSomething;
		}

		private void getPlanAndAgreedTime(DateTime date, DataRow agreedPlanRow, DataRow workPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
			out TimeStringCol agreedTimeCol, out TimeSpan agreedTime, out TimeStringCol planTimeCol, out TimeStringCol planNoBreaks, out TimeSpan planTime, out bool isHoliday, out DataRow holidayRow)
		{
			// Reads the day's agreed and plan strings from columns named by the date in yyyy-MM-dd
			// form, shortens the plan by absences on non-holidays, and on holidays adds the
			// holiday hours to the plan. A null agreedPlanRow or workPlanRow gives a null string,
			// but COUNTRY_CODE is read from workPlanRow first, so that row is required.
			string fieldName = date.ToString("yyyy-MM-dd");
			string countryCode = (string)workPlanRow["COUNTRY_CODE"];
			isHoliday = this.isHoliday(countryCode, fieldName, holidayCells, out holidayRow);
			string agreedTimeString = agreedPlanRow == null ? null : DataHelper.ToString(agreedPlanRow[fieldName]);
			string planTimeString = workPlanRow == null ? null : DataHelper.ToString(workPlanRow[fieldName]);
			// plan absence will be calculated with regard to the agreed time

			agreedTimeCol = new TimeStringCol(agreedTimeString);
			agreedTime = agreedTimeCol.Length;
			planTimeCol = new TimeStringCol(planTimeString);
			planNoBreaks = planTimeCol.CutBreaks(agreedTimeCol.GetBreaks());

			IDictionary<DataRow, IList<string>> absenceScope;
			IList<string> registeredTimeStrList;
			absenceScope = Absences.GetAbsenceScope(periodAbsenceRows, absenceReasons, date, planTimeCol, agreedTimeCol, isHoliday, holidayRow, out registeredTimeStrList);
			TimeStringCol noHolidayPlanTimeCol = TimeStringCol.FromTimeStringList(registeredTimeStrList);
			// MinValue marks planTime as not yet set; when the absence step does not set it, it is
			// computed from the unshortened plan string.
			planTime = TimeSpan.MinValue;
			if (noHolidayPlanTimeCol.Length > TimeSpan.Zero && !isHoliday)
			{
				planTimeCol = Absences.GetWorkedTime(planTimeCol, absenceScope, absenceReasons);
				planTime = planTimeCol.Length;
				planTimeString = planTimeCol.ToString();
			}
			if (planTime == TimeSpan.MinValue)
				planTime = TimeStringCol.CalculateTime(planTimeString);
			if (isHoliday)
			{
				TimeStringCol clonedAgreeTimeCol = agreedTimeCol.GetClone();
				// Holiday hours come from a clone of the agreed time and are added both to the
				// plan column and to planTime.
				TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref clonedAgreeTimeCol);
				TimeSpan holidayTime = holidayTimeCol.Length;
				planTimeCol = planTimeCol.Join(holidayTimeCol);
				planTime += holidayTime;
			}
		}

		private void adjustRuleHoursAccDayNightSpec(HourDayNightSpec[] hourDayNightSpecArr, ref TimeSpan[] dayRuleTimes)
		{
			// Reworks each day's rule time from the night, morning and day hours of that day and
			// its neighbours. Spec slot i+1 is day i, with the day before at slot i and the day
			// after at slot i+2, matching the offset set up by updateWeekBalance. Days whose rule
			// time is MinValue are left as they are.
			adjustRelativeMorningNightHours(ref hourDayNightSpecArr);
			adjustBothNightWorkHours(ref hourDayNightSpecArr, dayRuleTimes);
			for (int i = 0; i < dayRuleTimes.Length; i++)
			{
				TimeSpan spanTime = dayRuleTimes[i];
				if (spanTime > TimeSpan.MinValue)
				{
					double spanHours = spanTime.TotalHours;
					// day before
					HourDayNightSpec extensivePreSpec = hourDayNightSpecArr[i];
					// current day
					HourDayNightSpec extrasivePreSpec = hourDayNightSpecArr[i+1];
					// day after
					HourDayNightSpec postSpec = hourDayNightSpecArr[i+2];
					double preNightHours = extensivePreSpec.NightHours;

					// Example with an 8h rule: previous night 3h, morning 6h and agreed morning 4h
					// give excess morning min(9-8, 6-4) = 1h; night 2h plus the next day's agreed
					// worked morning 7h give excess night 1h; day 5h gives no excess. With
					// TotalHours 13 the rule time becomes 11h.
					double lastMorningHours = preNightHours + extrasivePreSpec.MorningHours;
					double excessMorning = Math.Max(0,
						Math.Min(
						lastMorningHours - spanHours,
						extrasivePreSpec.MorningHours - extrasivePreSpec.AgrMorningHours));
					double postMorningAgrHours = postSpec.GetMorningAgrWorkedHours();
					double excessNight = Math.Max(0,
						extrasivePreSpec.NightHours + postMorningAgrHours - spanHours);
					double excessDay = Math.Max(0,
						extrasivePreSpec.DayHours - spanHours);
					spanHours = extrasivePreSpec.TotalHours - excessMorning - excessNight - excessDay;
					dayRuleTimes[i] = TimeSpan.FromHours(spanHours);
				}
			}
		}
		private void adjustRelativeMorningNightHours(ref HourDayNightSpec[] hourDayNightSpecArr)
		{
			// Morning hours count as morning only when the day before has night hours, and night
			// hours as night only when the day after has morning hours; otherwise they move into
			// day hours, and agreed hours are checked against the neighbours' agreed hours the
			// same way. Specs change in place while the loop runs forward, so each day sees the
			// previous day's adjusted night hours but the next day's unadjusted morning hours;
			// missing neighbours at the ends count as zero.
			for (int i = 0; i < hourDayNightSpecArr.Length; i++)
			{
				double preNightHours = i > 0 ? hourDayNightSpecArr[i-1].NightHours : 0;
				double agrPreNightHours = i > 0 ? hourDayNightSpecArr[i - 1].AgrNightHours : 0;
				double postMorningHours = i < hourDayNightSpecArr.Length-1 ? hourDayNightSpecArr[i+1].MorningHours : 0;
				double agrPostMorningHours = i < hourDayNightSpecArr.Length-1 ? hourDayNightSpecArr[i+1].AgrMorningHours : 0;
				HourDayNightSpec spec = hourDayNightSpecArr[i];
				// morning
				if (preNightHours == 0 && spec.MorningHours > 0)
				{
					spec.DayHours = spec.DayHours + spec.MorningHours;
					spec.MorningHours = 0;
				}
				if (agrPreNightHours == 0 && spec.AgrMorningHours > 0)
				{
					spec.AgrDayHours = spec.AgrDayHours + spec.AgrMorningHours;
					spec.AgrMorningHours = 0;
				}
				// night
				if (postMorningHours == 0 && spec.NightHours > 0)
				{
					spec.DayHours = spec.DayHours + spec.NightHours;
					spec.NightHours = 0;
				}
				if (agrPostMorningHours == 0 && spec.AgrNightHours > 0)
				{
					spec.AgrDayHours = spec.AgrDayHours + spec.AgrNightHours;
					spec.AgrNightHours = 0;
				}
			}
		}
		
		private void adjustBothNightWorkHours(ref HourDayNightSpec[] hourDayNightSpecArr, TimeSpan[] dayRuleTimes)
		{
			// For inner specs with morning, night and day hours all positive, moves day hours into
			// morning until previous night plus morning reaches the rule hours, then into night
			// until night plus the next morning reaches them, and splits any day hours left
			// equally between both. dayRuleTimes[i-1] is the rule for spec i. Example, 8h rule:
			// previous night 2h, morning 3h, day 6h, night 1h, next morning 2h end as morning 6h,
			// night 4h, day 0.
			for (int i = 1; i < hourDayNightSpecArr.Length-1; i++)
			{
				HourDayNightSpec spec = hourDayNightSpecArr[i];
				if (spec.MorningHours > 0 && spec.NightHours > 0 && spec.DayHours > 0)
				{
					double hours = dayRuleTimes[i-1].TotalHours;
					double preNightHours = hourDayNightSpecArr[i-1].NightHours; 
					double fromMorningHours = preNightHours + spec.MorningHours;
					if (fromMorningHours < hours)
					{
						double breakHours = hours - fromMorningHours;
						if (breakHours > spec.DayHours)
						{
							spec.MorningHours = spec.MorningHours + spec.DayHours;
							spec.DayHours = 0;
						}
						else
						{
							spec.MorningHours = spec.MorningHours + breakHours;
							spec.DayHours = spec.DayHours - breakHours;
						}
					}
					if (spec.DayHours > 0)
					{
						double postMorningHours = hourDayNightSpecArr[i+1].MorningHours;
						double fromNightHours = spec.NightHours + postMorningHours;
						if (fromNightHours < hours)
						{
							double breakHours = hours - fromNightHours;
							if (breakHours > spec.DayHours)
							{
								spec.NightHours = spec.NightHours + spec.DayHours;
								spec.DayHours = 0;
							}
							else
							{
								spec.NightHours = spec.NightHours + breakHours;
								spec.DayHours = spec.DayHours - breakHours;
							}
						}
					}
					if (spec.DayHours > 0)
					{
						double infFormalDayHours = spec.DayHours / 2;
						spec.MorningHours = spec.MorningHours + infFormalDayHours;
						spec.NightHours = spec.NightHours + infFormalDayHours;
						spec.DayHours = 0;
					}
				}
			}
		}

		private void adjustRuleHours(int depID, Hashtable calculatedAgreedWorkedTimes, 
			DateTime startDate, DateTime endDate, ref TimeSpan weekRuleTime, ref TimeSpan utWeekRuleTime,
			TimeSpan dayRuleTime, ref TimeSpan[] dayRuleTimes)
		{
			// calculatedAgreedWorkedTimes might be null due to null RuleSetEditions object

			if (calculatedAgreedWorkedTimes != null)
			{
				// Scales the day, week and UT week rules down to this department's share when the
				// employee's hours over all departments exceed them. calculatedAgreedWorkedTimes
				// maps date strings to per-department entries whose TotalHours and PlusHours are
				// summed for all departments and for depID separately. Without the table, or with
				// no rule set, every day gets dayRuleTime unchanged.
				if (dayRuleTime > TimeSpan.MinValue || weekRuleTime > TimeSpan.MinValue || utWeekRuleTime > TimeSpan.MinValue)
				{
					TimeSpan signedHours = TimeSpan.Zero;
					TimeSpan signedHoursNoBreak = TimeSpan.Zero;
					TimeSpan signedDepHours = TimeSpan.Zero;
					TimeSpan signedDepHoursNoBreak = TimeSpan.Zero;
					// reduced/overridden hours
					TimeSpan reducedSignedHours = TimeSpan.Zero;
					TimeSpan reducedSignedHoursNoBreak = TimeSpan.Zero;

					int idx = 0;
					for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
					{
						string fieldName = date.ToString("yyyy-MM-dd");
						if (calculatedAgreedWorkedTimes.Contains(fieldName))
						{
							IList<CalcAgreedWorkedTime> dateCalcAgreedWorkedTime = (IList<CalcAgreedWorkedTime>)calculatedAgreedWorkedTimes[fieldName];
							TimeSpan dayRuleSignedHours = TimeSpan.Zero; TimeSpan dayRuleSignedHoursNoBreak = TimeSpan.Zero;
							TimeSpan dayRuleSignedDepHours = TimeSpan.Zero; TimeSpan dayRuleSignedDepHoursNoBreak = TimeSpan.Zero;
							foreach (CalcAgreedWorkedTime dayCalcAgreedWorkedTime in dateCalcAgreedWorkedTime)
							{
								if (dayCalcAgreedWorkedTime.DepartmentID == depID)
								{
									signedDepHours = signedDepHours + dayCalcAgreedWorkedTime.TotalHours;
									signedDepHoursNoBreak = signedDepHoursNoBreak + dayCalcAgreedWorkedTime.PlusHours;
									dayRuleSignedDepHours = dayRuleSignedDepHours + dayCalcAgreedWorkedTime.TotalHours;
									dayRuleSignedDepHoursNoBreak = dayRuleSignedDepHoursNoBreak + dayCalcAgreedWorkedTime.PlusHours;
								}
								signedHours = signedHours + dayCalcAgreedWorkedTime.TotalHours;
								signedHoursNoBreak = signedHoursNoBreak + dayCalcAgreedWorkedTime.PlusHours;
								dayRuleSignedHours = dayRuleSignedHours + dayCalcAgreedWorkedTime.TotalHours;
								dayRuleSignedHoursNoBreak = dayRuleSignedHoursNoBreak + dayCalcAgreedWorkedTime.PlusHours;
							}
							if (dayRuleTime > TimeSpan.MinValue)
							{
								if (dayRuleSignedHours > dayRuleTime &&
									dayRuleSignedHoursNoBreak > TimeSpan.Zero)
								{
									// Day share is the department's hours minus the excess over
									// the rule, weighted by the department's part of PlusHours.
									// Example: 10h in total, an 8h rule, 6h for this department
									// and 6 of 10 PlusHours give 6 - 2 × 6/10 = 4.8h, rounded to
									// 4:48.
									dayRuleTimes[idx] = TimeSpan.FromHours(dayRuleSignedDepHours.TotalHours -
										((dayRuleSignedHours.TotalHours - dayRuleTime.TotalHours) * dayRuleSignedDepHoursNoBreak.TotalHours /
										dayRuleSignedHoursNoBreak.TotalHours));
									TimeSpan dayTsMinutes;
									dayRuleTimes[idx] = CommonFunctions.TimeSpanRoundToMinutes(dayRuleTimes[idx], out dayTsMinutes);
									// Day reductions add up so the week calculation below works on
									// hours not already reduced by day rules.
									TimeSpan tsDayReducedHours = dayRuleSignedDepHours - dayRuleTimes[idx];
									TimeSpan tsDayReducedHoursNoBreak = dayRuleSignedHours - dayRuleTime;
									reducedSignedHours += tsDayReducedHours;
									reducedSignedHoursNoBreak += tsDayReducedHoursNoBreak;
								}
								else
								{
									// Within the day rule, the department's own hours become the
									// day's rule time.
									dayRuleTimes[idx] = dayRuleSignedDepHours;
								}
							}
							else
							{
								// Without a day rule the day keeps dayRuleTime, which here is
								// MinValue; dates missing from the table keep it too.
								dayRuleTimes[idx] = dayRuleTime;
							}
						}
						else
						{
							dayRuleTimes[idx] = dayRuleTime;
						}
						idx++;
					}

					if (weekRuleTime > TimeSpan.MinValue)
					{
						if (signedHours > weekRuleTime &&
							signedHoursNoBreak > TimeSpan.Zero)
						{
							// Example without day reductions: 45h in total against a 40h rule,
							// with 30h for the department and 30 of 45 PlusHours, give 30 - 5 ×
							// 30/45 ≈ 26.67h, rounded to 26:40.
							double depHoursCalc = signedDepHours.TotalHours - reducedSignedHours.TotalHours;
							double excessHoursCalc = signedHours.TotalHours - reducedSignedHoursNoBreak.TotalHours - weekRuleTime.TotalHours;
							double depHoursNoBreakCalc = signedDepHoursNoBreak.TotalHours - reducedSignedHours.TotalHours;
							double hoursNoBreakCalc = signedHoursNoBreak.TotalHours - reducedSignedHoursNoBreak.TotalHours;
							if (hoursNoBreakCalc > 0)
							{
								weekRuleTime = TimeSpan.FromHours(depHoursCalc - excessHoursCalc * depHoursNoBreakCalc / hoursNoBreakCalc);
								TimeSpan tsMinutes;
								weekRuleTime = CommonFunctions.TimeSpanRoundToMinutes(weekRuleTime, out tsMinutes);
							}
							else
							{
								weekRuleTime = signedDepHours;
							}
						}
						else
						{
							weekRuleTime = signedDepHours;
						}
					}

					if (utWeekRuleTime > TimeSpan.MinValue)
					{
						if (signedHours > utWeekRuleTime &&
							signedHoursNoBreak > TimeSpan.Zero)
						{
							// Over the UT rule the department's hours become the rule; otherwise
							// the rule is the department's hours plus one hour.
							utWeekRuleTime = signedDepHours;
						}
						else
						{
							utWeekRuleTime = signedDepHours.Add(new TimeSpan(1, 0, 0));
						}
					}
					return;
				}
			}
			// Fallback: each day of the range gets dayRuleTime.
			int i = 0;
			for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
			{
				dayRuleTimes[i++] = dayRuleTime;
			}
		}


		private void fillWeekBalance(TimeSpan[] agreed, TimeSpan[] hours, DateTime startDate, ref IDictionary<DateTime, TimeSpan> weekBalance)
		{
			// Adds one entry per day, dated from startDate, with
			// CommonFunctions.GetArrayDifference of the two arrays, leaving out zero differences;
			// the dictionary must not already hold those dates, since Add throws on duplicates.
			TimeSpan[] balance = CommonFunctions.GetArrayDifference(agreed, hours);
			for (int i = 0; i < balance.Length; i++)
			{
				if (balance[i] != TimeSpan.Zero)
				{
					DateTime date = startDate.AddDays(i);
					weekBalance.Add(date, balance[i]);
				}
			}
		}

		public void GetWeekBalance(IList<AgreedTime> agreedTimes, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, Hashtable calculatedAgreedWorkedTimes,
			out IDictionary<DateTime, TimeSpan> weekBalance, out IDictionary<DateTime, TimeSpan> weekUTBalance)
		{
			// Registered-time version of GetWeekBalance: same outputs, with regPlanRow's time
			// taking the place of the plan.
			weekBalance = new Dictionary<DateTime, TimeSpan>();
			weekUTBalance = new Dictionary<DateTime, TimeSpan>();
			foreach (AgreedTime agreedTime in agreedTimes)
			{
				updateWeekBalance(agreedTime, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows, absenceReasons, calculatedAgreedWorkedTimes, ref weekBalance, ref weekUTBalance);
			}
		}

		private void updateWeekBalance(AgreedTime emplAgreedTime, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow, 
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, Hashtable calculatedAgreedWorkedTimes, 
			ref IDictionary<DateTime, TimeSpan> weekBalance, ref IDictionary<DateTime, TimeSpan> weekUTBalance)
		{
			// Same steps as the plan version, except that rule scaling uses regPlanRow's
			// department, the balancing caps registered hours, and the OT and UT maxima compare
			// the break-free plan with registered time cut by the plan's breaks.
			int days = (int)(emplAgreedTime.EndDate - emplAgreedTime.StartDate).TotalDays + 1;
			TimeSpan[] agreed = new TimeSpan[days];
			TimeSpan[] planned = new TimeSpan[days];
			TimeSpan plannedTime = TimeSpan.Zero;
			bool[] holidays = new bool[days];
			TimeSpan[] holidayHours = new TimeSpan[days];
			bool containsHolidays = false;
			TimeSpan[] balances;
			TimeSpan agreedTimeSum = TimeSpan.Zero;
			TimeSpan[] calculatedDayRuleTimes = new TimeSpan[days];
			TimeSpan dayRuleTime = emplAgreedTime.DayRuleHours > 0d ? TimeSpan.FromHours(emplAgreedTime.DayRuleHours) : TimeSpan.MinValue;
			TimeSpan weekRuleTime = emplAgreedTime.WeekRuleHours.Hours > 0d ? TimeSpan.FromHours(emplAgreedTime.WeekRuleHours.Hours * emplAgreedTime.WeeksInCycle) : TimeSpan.MinValue;
			TimeSpan utWeekRuleTime = emplAgreedTime.UTWeekRuleHours.Hours > 0d ? TimeSpan.FromHours(emplAgreedTime.UTWeekRuleHours.Hours * emplAgreedTime.WeeksInCycle) : TimeSpan.MinValue;
			TimeSpan[] maxOTTimes = new TimeSpan[days];
			TimeSpan[] maxUTTimes = new TimeSpan[days];
			if (weekRuleTime < utWeekRuleTime)
				weekRuleTime = utWeekRuleTime;

			// regPlanRow is required; its DEP_ID drives adjustRuleHours.
			int regDepID = (int)regPlanRow["DEP_ID"];

			adjustRuleHours(regDepID, calculatedAgreedWorkedTimes, emplAgreedTime.StartDate, emplAgreedTime.EndDate, ref weekRuleTime, ref utWeekRuleTime,
				dayRuleTime, ref calculatedDayRuleTimes);

			int idx = -1;
			HourDayNightSpec[] hourDayNightSpecArr = new HourDayNightSpec[days + 2];
			for (DateTime date = emplAgreedTime.StartDate.AddDays(-1); date <= emplAgreedTime.EndDate.AddDays(1); date = date.AddDays(1))
			{
				TimeStringCol agreedTimeCol;
				TimeSpan agreedTime;
				TimeStringCol planTimeCol;
				TimeStringCol planNoBreaks;
				TimeSpan planTime;
				TimeStringCol regTimeCol;
				TimeSpan regTime;
				bool isHoliday;
				DataRow holidayRow;
				adjustCostMoveHours(emplAgreedTime, date, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows, absenceReasons,
					null, null, null, out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out regTimeCol, out regTime, out isHoliday, out holidayRow);

				// Specs here pair agreed time with registered time instead of the plan.
				hourDayNightSpecArr[idx + 1] = new HourDayNightSpec(agreedTimeCol, regTimeCol);

				if (idx >= 0 && idx < days)
				{
					agreed[idx] = agreedTime;
					agreedTimeSum += agreed[idx];
					planned[idx] = regTime;
					plannedTime += regTime;
					holidays[idx] = isHoliday;
					holidayHours[idx] = getNoHolidayTime(isHoliday, holidayRow, regTimeCol);
					containsHolidays = containsHolidays ? true : isHoliday;

					IList<string> planNoBreaksTimeStringsDay = planNoBreaks.ToTimeStringList(false);
					// Registered time loses the plan's breaks before the rule maxima are counted.
					TimeStringCol regNoBreaksCol = regTimeCol.CutBreaks(planTimeCol.GetBreaks());
					IList<string> regNoBreaksTimeStringsDay = regNoBreaksCol.ToTimeStringList(false);
					maxOTTimes[idx] = RuleDefs.CountOverlappingTime(emplAgreedTime.RuleDefRows, date,
						planNoBreaksTimeStringsDay, regNoBreaksTimeStringsDay, holidayRow, RuleTypes.OT);
					maxUTTimes[idx] = RuleDefs.CountOverlappingTime(emplAgreedTime.RuleDefRows, date,
						planNoBreaksTimeStringsDay, regNoBreaksTimeStringsDay, holidayRow, RuleTypes.UT);
				}
				idx++;
			}

			adjustRuleHoursAccDayNightSpec(hourDayNightSpecArr, ref calculatedDayRuleTimes);

			balanceDayWeekRule(ref planned, out balances, agreed, maxOTTimes,
				agreedTimeSum, dayRuleTime, calculatedDayRuleTimes, weekRuleTime,
				containsHolidays ? holidays : null, holidayHours);
			fillWeekBalance(agreed, planned, emplAgreedTime.StartDate, ref weekBalance);
			TimeSpan[] adjustUTHours;
			if (utWeekRuleTime > plannedTime)
			{
				utWeekRuleTime = plannedTime;
				adjustUTHours = (TimeSpan[])planned.Clone();
				balanceDayWeekRule(ref adjustUTHours, out balances, agreed, maxUTTimes, agreedTimeSum, dayRuleTime, calculatedDayRuleTimes, utWeekRuleTime,
					containsHolidays ? holidays : null, holidayHours);
			}
			else
			{
				adjustUTHours = new TimeSpan[planned.Length];
			}
			fillWeekBalance(planned, adjustUTHours, emplAgreedTime.StartDate, ref weekUTBalance);
		}

		/// <summary>
		/// Registered-time version: all three strings act as overrides and are written back only
		/// when a move happened.
		/// </summary>
		public bool AdjustCostMoveHours(AgreedTime emplAgreedTime, DateTime date, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
			ref string agreedTimeString, ref string planTimeString, ref string regTimeString)
		{
			DataRow holidayRow;
			bool isHoliday;
			TimeStringCol originalAgreedTimeCol = new TimeStringCol(agreedTimeString);
			TimeStringCol originalPlanTimeCol = new TimeStringCol(planTimeString);
			TimeStringCol originalRegTimeCol = new TimeStringCol(regTimeString);
			TimeSpan agreedTime;
			TimeStringCol agreedTimeCol;
			TimeStringCol planTimeCol;
			TimeStringCol planNoBreaks;
			TimeSpan planTime;
			TimeStringCol regTimeCol;
			TimeSpan regTime;
			if (adjustCostMoveHours(emplAgreedTime, date, agreedPlanRow, workPlanRow, regPlanRow,
				holidayCells, periodAbsenceRows, absenceReasons, 
				originalAgreedTimeCol, originalPlanTimeCol, originalRegTimeCol,
				out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out regTimeCol, out regTime, out isHoliday, out holidayRow))
			{
				agreedTimeString = agreedTimeCol.ToString(false);
				planTimeString = planTimeCol.ToString(false);
				regTimeString = regTimeCol.ToString(false);
				return true;
			}
			return false;
		}
		private bool adjustCostMoveHours(AgreedTime emplAgreedTime, DateTime date, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow,
					Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
					TimeStringCol originalAgreedTimeCol, TimeStringCol originalPlanTimeCol, TimeStringCol originalRegTimeCol,
					out TimeStringCol agreedTimeCol, out TimeSpan agreedTime, out TimeStringCol planTimeCol, out TimeStringCol planNoBreaks, out TimeSpan planTime, out TimeStringCol regTimeCol, out TimeSpan regTime, out bool isHoliday, out DataRow holidayRow)
		{
			// Same order as the plan version, with registered time also removed and added by the
			// cost-move rules.
			bool moved = false;
			getRegPlanAndAgreedTime(date, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows, absenceReasons,
				out agreedTimeCol, out agreedTime, out planTimeCol, out planNoBreaks, out planTime, out regTimeCol, out regTime, out isHoliday, out holidayRow);
			if (originalAgreedTimeCol != null)
			{
				agreedTimeCol = originalAgreedTimeCol;
				agreedTime = agreedTimeCol.Length;
			}
			if (originalPlanTimeCol != null)
			{
				planTimeCol = originalPlanTimeCol;
				planTime = planTimeCol.Length;
			}
			if (originalRegTimeCol != null)
			{
				regTimeCol = originalRegTimeCol;
				regTime = regTimeCol.Length;
			}

			if (date >= emplAgreedTime.StartDate && date <= emplAgreedTime.EndDate)
			{
				DataRow[] costMoveRuleDefRows = RuleDefs.FindRules(emplAgreedTime.RuleDefRows, RuleTypes.COST_MOVE);
				if (costMoveRuleDefRows != null && costMoveRuleDefRows.Length > 0)
				{
					// remove possible move rule in this day
					moved = moveRemoveCost(date, costMoveRuleDefRows, holidayRow, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime, ref regTimeCol, ref regTime);
					// (this day should be moved forward, "+1")
					moved |= moveAddCost(date.AddDays(-1), "+1", costMoveRuleDefRows, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows,
						absenceReasons, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime, ref regTimeCol, ref regTime);
					// (this day should be moved back, "-1")
					moved |= moveAddCost(date.AddDays(1), "-1", costMoveRuleDefRows, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows,
						absenceReasons, ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime, ref regTimeCol, ref regTime);
				}
			}
			return moved;
		}


		// returns true if something had to be added
		private bool moveAddCost(DateTime date, string ruleParam, DataRow[] costMoveRuleDefRows, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime, 
			ref TimeStringCol regTimeCol, ref TimeSpan regTime)
		{
			DataRow holidayRowMoveDay;
			bool isHoliday;
			TimeStringCol agreedTimeColMoveDay;
			TimeStringCol planTimeColMoveDay;
			TimeStringCol planNoBreaksMoveDay;
			TimeStringCol regTimeColMoveDay;
			TimeSpan agreedTimeMoveDay;
			TimeSpan planTimeMoveDay;
			TimeSpan regTimeMoveDay;
			
			// Loads the neighbouring day's time, registered time included, and delegates.
			getRegPlanAndAgreedTime(date, agreedPlanRow, workPlanRow, regPlanRow, holidayCells, periodAbsenceRows, absenceReasons,
				out agreedTimeColMoveDay, out agreedTimeMoveDay, out planTimeColMoveDay, out planNoBreaksMoveDay, out planTimeMoveDay, out regTimeColMoveDay, out regTimeMoveDay, out isHoliday, out holidayRowMoveDay);
			return moveAddCost(date, ruleParam, costMoveRuleDefRows, agreedTimeColMoveDay, planTimeColMoveDay, regTimeColMoveDay, holidayRowMoveDay,
				ref agreedTimeCol, ref agreedTime, ref planTimeCol, ref planNoBreaks, ref planTime, ref regTimeCol, ref regTime);
		}
		// returns true if adjusted
		private bool moveAddCost(DateTime date, string ruleParam, DataRow[] costMoveRuleDefRows, TimeStringCol agreedTimeColMoveDay, 
			TimeStringCol planTimeColMoveDay, TimeStringCol regTimeColMoveDay, DataRow holidayRowMoveDay,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime, 
			ref TimeStringCol regTimeCol, ref TimeSpan regTime)
		{
			// As the plan version, also joining matched registered time; all six columns must be
			// valid, so a day with invalid registered time gets no moves at all.
			IList<string> agreedTimeStringsDay = agreedTimeColMoveDay.ToTimeStringList(false);
			IList<string> planTimeStringsDay = planTimeColMoveDay.ToTimeStringList(false);
			IList<string> regTimeStringsDay = regTimeColMoveDay.ToTimeStringList(false);
			bool hasSpecialDayRule = RuleDefs.HasSpecialDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool hasWeekDayRule = RuleDefs.HasWeekDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool addedSomething = false;
			if (agreedTimeColMoveDay.IsValid && agreedTimeCol.IsValid && planTimeColMoveDay.IsValid && planTimeCol.IsValid
				&& regTimeColMoveDay.IsValid && regTimeCol.IsValid)
			{
				foreach (DataRow row in costMoveRuleDefRows)
				{
					string currentCostMoveParam = DataHelper.ToString(row["PARAMETERS"]);
					if (currentCostMoveParam == ruleParam)
					{
						IList<string> unneeded;
						if (RuleDefs.PeriodOverlaps(row, regTimeStringsDay, date, hasSpecialDayRule, hasWeekDayRule, holidayRowMoveDay, ref regTimeStringsDay, out unneeded))
						{
							regTimeCol = regTimeCol.Join(unneeded, false);
							regTime = regTimeCol.Length;
							addedSomething = true;
						}
						if (RuleDefs.PeriodOverlaps(row, planTimeStringsDay, date, hasSpecialDayRule, hasWeekDayRule, holidayRowMoveDay, ref planTimeStringsDay, out unneeded))
						{
							planTimeCol = planTimeCol.Join(unneeded, false);
							planNoBreaks = planNoBreaks.Join(unneeded, false);
							planTime = planTimeCol.Length;
							addedSomething = true;
						}
						if (RuleDefs.PeriodOverlaps(row, agreedTimeStringsDay, date, hasSpecialDayRule, hasWeekDayRule, holidayRowMoveDay, ref agreedTimeStringsDay, out unneeded))
						{
							agreedTimeCol = agreedTimeCol.Join(unneeded, false);
							agreedTime = agreedTimeCol.Length;
							addedSomething = true;
						}
					}
				}
			}
			return addedSomething;
		}

		private bool moveRemoveCost(DateTime date, DataRow[] costMoveRuleDefRows, DataRow holidayRow,
			ref TimeStringCol agreedTimeCol, ref TimeSpan agreedTime, ref TimeStringCol planTimeCol, ref TimeStringCol planNoBreaks, ref TimeSpan planTime,
			ref TimeStringCol regTimeCol, ref TimeSpan regTime)
		{
			// As the plan version, also cutting matched registered time; all three columns must be
			// valid.
			IList<string> agreedTimeStrings = agreedTimeCol.ToTimeStringList(false);
			IList<string> planTimeStrings = planTimeCol.ToTimeStringList(false);
			IList<string> regTimeStrings = regTimeCol.ToTimeStringList(false);
			bool hasSpecialDayRule = RuleDefs.HasSpecialDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool hasWeekDayRule = RuleDefs.HasWeekDayRule(costMoveRuleDefRows, date, RuleTypes.COST_MOVE);
			bool removedSomething = false;
			if (agreedTimeCol.IsValid && planTimeCol.IsValid && regTimeCol.IsValid)
			{
				foreach (DataRow row in costMoveRuleDefRows)
				{
					IList<string> unneeded;
					if (RuleDefs.PeriodOverlaps(row, regTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref regTimeStrings, out unneeded))
					{
						regTimeCol = regTimeCol.CutTimeStrings(unneeded);
						regTime = regTimeCol.Length;
						removedSomething = true;
					}
					if (RuleDefs.PeriodOverlaps(row, planTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref planTimeStrings, out unneeded))
					{
						planTimeCol = planTimeCol.CutTimeStrings(unneeded);
						planNoBreaks = planNoBreaks.CutTimeStrings(unneeded);
						planTime = planTimeCol.Length;
						removedSomething = true;
					}
					if (RuleDefs.PeriodOverlaps(row, agreedTimeStrings, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, ref agreedTimeStrings, out unneeded))
					{
						agreedTimeCol = agreedTimeCol.CutTimeStrings(unneeded);
						agreedTime = agreedTimeCol.Length;
						removedSomething = true;
					}
				}
			}
			return removedSomething;
		}

		private void getRegPlanAndAgreedTime(DateTime date, DataRow agreedPlanRow, DataRow workPlanRow, DataRow regPlanRow,
			Hashtable holidayCells, DataRow[] periodAbsenceRows, AbsenceReasons absenceReasons, 
			out TimeStringCol agreedTimeCol, out TimeSpan agreedTime, out TimeStringCol planTimeCol, out TimeStringCol planNoBreaks, out TimeSpan planTime, out TimeStringCol regTimeCol, out TimeSpan regTime, out bool isHoliday, out DataRow holidayRow)
		{
			// Reads agreed, plan and registered time for the date; COUNTRY_CODE and the registered
			// string come from regPlanRow, which is required. Absences shorten registered time on
			// non-holidays, holidays add the holiday hours to registered time, and planTime is the
			// plan's own length.
			string fieldName = date.ToString("yyyy-MM-dd");
			string countryCode = (string)regPlanRow["COUNTRY_CODE"];
			isHoliday = this.isHoliday(countryCode, fieldName, holidayCells, out holidayRow);
			string agreedTimeString = agreedPlanRow == null ? null : DataHelper.ToString(agreedPlanRow[fieldName]);
			string planTimeString = workPlanRow == null ? null : DataHelper.ToString(workPlanRow[fieldName]);
			string regTimeString = DataHelper.ToString(regPlanRow[fieldName]);
			// plan absence will be calculated with regard to the agreed time

			agreedTimeCol = new TimeStringCol(agreedTimeString);
			planTimeCol = new TimeStringCol(planTimeString);
			planNoBreaks = planTimeCol.CutBreaks(agreedTimeCol.GetBreaks());
			agreedTimeCol.CutBreaks();
			agreedTime = agreedTimeCol.Length;
			regTimeCol = new TimeStringCol(regTimeString);
			regTime = regTimeCol.Length;
			planTime = planTimeCol.Length;

			IDictionary<DataRow, IList<string>> absenceScope;
			IList<string> registeredTimeStrList;
			absenceScope = Absences.GetRegAbsenceScope(periodAbsenceRows, absenceReasons, date, regTimeCol, planTimeCol, agreedTimeCol, isHoliday, holidayRow, out registeredTimeStrList);
			TimeStringCol noHolidayRegTimeCol = TimeStringCol.FromTimeStringList(registeredTimeStrList);
			if (noHolidayRegTimeCol.Length > TimeSpan.Zero && !isHoliday)
			{
				regTimeCol = Absences.GetWorkedTime(regTimeCol, absenceScope, absenceReasons);
				regTime = regTimeCol.Length;
				regTimeString = regTimeCol.ToString();
			}
			if (isHoliday)
			{
				TimeStringCol clonedAgreeTimeCol = agreedTimeCol.GetClone();
				TimeStringCol holidayTimeCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref clonedAgreeTimeCol);
				TimeSpan holidayTime = holidayTimeCol.Length;
				regTimeCol = regTimeCol.Join(holidayTimeCol);
				regTime = regTime + holidayTime;
			}
		}

		private TimeStringCol getRegJoinedAbsences(TimeStringCol registered, ref TimeStringCol absences, TimeStringCol planned, TimeStringCol agreed)
		{
			absences = absences.CutTimeStrings(registered);
			TimeStringCol registeredCol = registered.Join(absences);
			TimeStringCol absenceRegBreaks = planned.GetBreaks(agreed.GetBreaks());
			TimeStringCol regBreaks = registered.GetBreaks(absenceRegBreaks);
			TimeSpan lackingBreakTime = absenceRegBreaks.Length - regBreaks.Length;
			absences.SetBreakLength(absenceRegBreaks.Length);
			absenceRegBreaks = absences.GetBreaks(absenceRegBreaks);
			absenceRegBreaks = absenceRegBreaks.CutTimeStrings(regBreaks);
			if (absenceRegBreaks.Length > lackingBreakTime)
				absenceRegBreaks.Shorten(absenceRegBreaks.Length - lackingBreakTime);
			TimeStringCol overlappedBreaks = absenceRegBreaks.Join(regBreaks);
			absences.InsertBreaks(absenceRegBreaks);
			registeredCol.InsertBreaks(overlappedBreaks);
			return registeredCol;
		}

		private void balanceDayWeekRule(ref TimeSpan[] values, out TimeSpan[] balances, TimeSpan[] agreed, TimeSpan[] maxAvailableHours, TimeSpan agreedTime, TimeSpan dayRuleTime, TimeSpan[] dayRuleTimes, TimeSpan weekRuleTime, bool[] holidays, TimeSpan[] hoursNoHolidays)
		{
			// Caps values per day and then as a week, moving cut time into balances, and finally
			// keeps each day's balance within maxAvailableHours. The day pass runs when a day rule
			// exists, and on holidays a day's cap is the larger of agreed and non-holiday hours
			// instead of the day rule. The week pass runs when there is no day rule or a week rule
			// is set, using the agreed total when the week rule is not set.
			balances = new TimeSpan[values.Length];
			if (dayRuleTime > TimeSpan.MinValue)
			{
				if (holidays != null)
				{
					TimeSpan[] manuallySpecDayRuleTimes = new TimeSpan[holidays.Length];
					for (int i = 0; i < holidays.Length; i++)
					{
						manuallySpecDayRuleTimes[i] = holidays[i] ? CommonFunctions.TimeSpanMax(agreed[i], hoursNoHolidays[i]) : dayRuleTimes[i];
					}
					balance(ref values, ref balances, manuallySpecDayRuleTimes, TimeSpan.Zero);
				}
				else
				{
					balance(ref values, ref balances, dayRuleTimes, TimeSpan.Zero);
				}
			}
			// With both day and week rules set, both passes run, day pass first.
			if (dayRuleTime == TimeSpan.MinValue || weekRuleTime != TimeSpan.MinValue)
			{
				// balance week
				TimeSpan time = CommonFunctions.GetArraySum(values);
				if (weekRuleTime == TimeSpan.MinValue)
					weekRuleTime = agreedTime;
				if (time > weekRuleTime)
				{
					// Excess is first cut from days worked beyond agreed time, latest day first;
					// only what is left is spread by the average cap.
					lastDayOTBalance(ref values, ref balances, agreed, weekRuleTime, ref time);
				}
				if (time > weekRuleTime)
				{
					// The average cap brings the total down to the week rule and leaves days below
					// it untouched.
					TimeSpan averageBalance = findAbsoluteAverage(values, weekRuleTime);
					balance(ref values, ref balances, averageBalance, weekRuleTime);
				}
			}
			balanceMaxValues(ref values, ref balances, maxAvailableHours);
		}

		private void lastDayOTBalance(ref TimeSpan[] values, ref TimeSpan[] balances, TimeSpan[] agreed, TimeSpan weekRuleTime, ref TimeSpan totalTime)
		{
			// ensures balance of OT at the end of the week
			TimeSpan otTime = totalTime - weekRuleTime;
			// Days at or below agreed time are skipped, and totalTime goes down by ref so the
			// caller can tell whether excess remains. Example: values 8h, 8h, 10h with agreed 8h
			// each and a 24h rule lose 2h on the last day, ending 8h, 8h, 8h with a 2h balance
			// there.
			for (int i = values.Length - 1; i >= 0; i--)
			{
				if (values[i] > agreed[i])
				{
					TimeSpan balance = CommonFunctions.TimeSpanMin(values[i] - agreed[i], otTime);
					values[i] -= balance;
					balances[i] += balance;
					otTime -= balance;
					totalTime = totalTime - balance;
					if (otTime <= TimeSpan.Zero)
						return;
				}
			}
		}

		private TimeSpan findAbsoluteAverage(TimeSpan[] values, TimeSpan coverValue)
		{
			// Finds the cap that, applied to every day, leaves a total of coverValue: days at or
			// below the current cap keep their hours and the rest of coverValue is shared by the
			// days above it, repeated until the count of days above stops changing. Example: 2h,
			// 10h, 10h with 18h start at 6h, then 16h over two days gives 8h, which is stable, and
			// capping gives 2h, 8h, 8h.
			TimeSpan averageBalance = CommonFunctions.TimeSpanDiv(coverValue, values.Length);
			int daysAboveAverage = 0;
			int daysAboveAverageOld = -1;
			while (daysAboveAverage != daysAboveAverageOld)
			{
				TimeSpan sumAboveAverage = coverValue;
				daysAboveAverageOld = daysAboveAverage;
				daysAboveAverage = 0;
				foreach (TimeSpan t in values)
				{
					if (t <= averageBalance)
					{
						sumAboveAverage -= t;
					}
					else
					{
						daysAboveAverage++;
					}
				}
				averageBalance = CommonFunctions.TimeSpanDiv(sumAboveAverage, daysAboveAverage);
			}
			return averageBalance;
		}

		private void balance(ref TimeSpan[] values, ref TimeSpan[] balances, TimeSpan[] balancePoints, TimeSpan wholeBalance)
		{
			// Caps each day at its own balance point rounded to minutes and adds the cut to
			// balances; a MinValue point means no cap for that day.
			int changed = 0;
			for (int i = 0; i < values.Length; i++)
			{
				if (balancePoints[i] > TimeSpan.MinValue)
				{
					TimeSpan minutesRemains;
					
					TimeSpan balancePointMinutes = CommonFunctions.TimeSpanRoundToMinutes(balancePoints[i], out minutesRemains);

					if (values[i] > balancePointMinutes)
					{
						changed++;
						TimeSpan balance = values[i] - balancePointMinutes;
						values[i] = balancePointMinutes;
						balances[i] += balance;
					}
				}
			}
		}


		private void balance(ref TimeSpan[] values, ref TimeSpan[] balances, TimeSpan balancePoint, TimeSpan wholeBalance)
		{
			// Caps every day at one balance point rounded to minutes and adds the cut to balances;
			// the rounding remainder feeds the next day's point, so rounding does not drift across
			// the week.
			TimeSpan minutesRemains;
			TimeSpan balancePointMinutes = 
				CommonFunctions.TimeSpanRoundToMinutes(balancePoint, out minutesRemains);
			int changed = 0;
			for (int i = 0; i < values.Length; i++)
			{
				if (values[i] > balancePointMinutes)
				{
					changed++;
					TimeSpan balance = values[i] - balancePointMinutes;
					values[i] = balancePointMinutes;
					balances[i] += balance;
				}
				balancePointMinutes =
				// carries the remaining seconds over to the next day
				CommonFunctions.TimeSpanRoundToMinutes(balancePoint + minutesRemains, out minutesRemains);
			}
		}

		private void balanceMaxValues(ref TimeSpan[] values, ref TimeSpan[] balances, TimeSpan[] maxAvailableHours)
		{
			// Keeps each day's balance within maxAvailableHours: excess balance goes back into
			// that day's value and into a pool, which is then given to days with room in index
			// order and taken out of their values. Example: balances 3h and 0h with maxima 1h and
			// 2h end as 1h and 2h, the first value up 2h and the second down 2h. Pool time with
			// nowhere to go stays in the values it was returned to.
			TimeSpan reservedTime = TimeSpan.Zero;
			IList<int> unusedIndexes = new List<int>();
			for (int i = 0; i < values.Length; i++)
			{
				if (balances[i] > maxAvailableHours[i])
				{
					TimeSpan overTime = balances[i] - maxAvailableHours[i];
					reservedTime += overTime;
					balances[i] = maxAvailableHours[i];
					values[i] += overTime;
				}
				else if (balances[i] < maxAvailableHours[i])
				{
					unusedIndexes.Add(i);
				}
			}
			IEnumerator<int> enumeratorUnused = unusedIndexes.GetEnumerator();
			while (reservedTime > TimeSpan.Zero && enumeratorUnused.MoveNext())
			{
				TimeSpan availableTime = maxAvailableHours[enumeratorUnused.Current] - balances[enumeratorUnused.Current];
				TimeSpan addedTime = CommonFunctions.TimeSpanMin(availableTime, reservedTime);
				balances[enumeratorUnused.Current] += addedTime;
				values[enumeratorUnused.Current] -= addedTime;
				reservedTime -= addedTime;
			}
		}

		private bool isHoliday(string countryCode, string fieldName, Hashtable holidayCells, out DataRow holidayRow)
		{
			// Looks up holidayCells by country code, underscore and the yyyy-MM-dd date string; a
			// hit returns the stored holiday row.
			string country_date = string.Format("{0}_{1}", countryCode, fieldName);
			if (holidayCells.Contains(country_date))
			{
				holidayRow = (DataRow)holidayCells[country_date];
				return true;
			}
			else
			{
				holidayRow = null;
				return false;
			}
		}

		public ManualPay GetManualPay(int employeeID, DateTime startDate, DateTime endDate)
		{
			// The manual pay reads below pass straight through to ManualPayData.
			return manualPayData.GetManualPay(employeeID, startDate, endDate);
		}
		public ManualPay GetEmployeeListManualPay(IList<DataRow> employeeList, DateTime startDate, DateTime endDate)
		{
			return manualPayData.GetEmployeeListManualPay(employeeList, startDate, endDate);
		}
		public ManualPay GetDepManualPay(int departmentID, DateTime startDate, DateTime endDate)
		{
			return manualPayData.GetDepManualPay(departmentID, startDate, endDate);
		}

		public void UpdateManualPay(ManualPay manualPay)
		{
			Hashtable newRows;
			Hashtable originalRows;
			Hashtable deletedRows;

			// Changed rows are collected by ID before the save and logged only after it returns,
			// so a failed save logs nothing.
			DataHelper.GetChangedRowTables(manualPay, "ID", out newRows, out originalRows, out deletedRows);

			manualPayData.UpdateManualPay(manualPay);

			LogSystem.AddAsChangesToMemLog("ManualPay", newRows, originalRows, deletedRows);
		}

		public void AddManualPayPeriods(ref IList<PayPeriod> payPeriods, int employeeID, string countryCode, int departmentID, DateTime date, ManualPay manualPay)
		{
			// Appends to the caller's list one period per manual pay row selected for the
			// employee, department and date, passing countryCode to each.
			DataRow[] rows = manualPay.Select(employeeID, departmentID, date);
			foreach (DataRow row in rows)
			{
				payPeriods.Add(PayPeriod.BuildManualPeriod(row, countryCode));
			}
		}

		public double GetTariff(DataRow extraPayDefRow, DateTime date, int employeeID, string countryCode, DateTime birthDate, int municipalityID, Departments departments, int departmentID, out bool isPercentage, out string tariffString, out string intTariffString)
		{
			// Overload without countries; it passes null for them.
			return GetTariff(extraPayDefRow, date, employeeID, countryCode, birthDate, municipalityID, null, departments, departmentID, out isPercentage, out tariffString, out intTariffString);
		}
		public double GetTariff(DataRow extraPayDefRow, DateTime date, int employeeID, string countryCode, DateTime birthDate, int municipalityID, Countries countries, Departments departments, int departmentID, out bool isPercentage, out string tariffString, out string intTariffString)
		{
			// The pay definition supplies a dictionary of required parameters whose values are
			// filled here; keys are copied first so the loop does not enumerate the dictionary it
			// writes to, and a null dictionary is passed on unchanged.
			IDictionary<PaymentDefParamTypes, object> parameters = ExtraPayDefs.GetTariffReqParams(extraPayDefRow);
			if (parameters != null)
			{
				PaymentDefParamTypes[] reqParams = new PaymentDefParamTypes[parameters.Keys.Count];
				parameters.Keys.CopyTo(reqParams, 0);
				foreach (PaymentDefParamTypes reqParam in reqParams)
				{
					parameters[reqParam] = getExtraTariffParamValue(reqParam, date, employeeID, birthDate, municipalityID, departments, departmentID);
				}
			}
			return ExtraPayDefs.GetTariff(extraPayDefRow, parameters, countryCode, countries, out isPercentage, out tariffString, out intTariffString);
		}
		private object getExtraTariffParamValue(PaymentDefParamTypes param, DateTime date, int employeeID, DateTime birthDate, int municipalityID, Departments departments, int departmentID)
		{
			// AGE uses birthDate only when it is above DateTime.MinValue and REGION uses
			// municipalityID only when it is above -1, both giving DBNull.Value otherwise;
			// DEP_REGION reads MUNICIPALITY_ID from the department row found by primary key. Any
			// other parameter type throws ApplicationException.
			if (param == PaymentDefParamTypes.AGE)
			{
				if (birthDate > DateTime.MinValue)
				{
					return CommonFunctions.CalculateAge(birthDate, date);
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if (param == PaymentDefParamTypes.REGION)
			{
				if (municipalityID > -1)
				{
					return municipalityID;
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if (param == PaymentDefParamTypes.DEP_REGION)
			{
				DataRow departmentRow = ((DataTable)departments).Rows.Find(departmentID);
				return departmentRow["MUNICIPALITY_ID"];
			}
			throw new ApplicationException(string.Format("Parameter {0} not implemented!", param.ToString()));
		}
	}
}
