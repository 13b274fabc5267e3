/*
 * Business layer for employee absences. It reads and saves absences, absence reasons, alarm
 * definitions and reason validation keys through data-access objects, and the reason save runs in
 * one SQL transaction. Static helpers count the days of an absence under a reason's day-definition
 * rule and holidays. CountAvailableAbsenceDays builds a period-by-period ledger of allowance, days
 * used and carried-over days, using period-boundary helpers that must agree with IsSamePeriod.
 * Other methods find absences due for alarms, compute pay plans using earlier linked absences,
 * refresh stored day and hour counts, and check how often a reason may recur.
 */
using System;
using System.Data;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for AbsenceSystem.
	/// </summary>
	public class AbsenceSystem
	{
		/// <summary>
		/// Each instance owns its own data-access objects; nothing is shared between AbsenceSystem
		/// instances.
		/// </summary>
		private AbsenceData data = new AbsenceData();
		private AbsenceReasonData absenceReasonData = new AbsenceReasonData();
		private AbsenceAlarmDefData alarmDefData = new AbsenceAlarmDefData();
		private AbsenceAlarmData alarmData = new AbsenceAlarmData();
		private AbsenceReasonValidKeyData reasonValidData = new AbsenceReasonValidKeyData();

		/// <summary>
		/// Created on first use by CountAvailableAbsenceDays or CountAbsenceRuleDays and then
		/// reused by this instance.
		/// </summary>
		private HolidaySystem holidaySystem;
		/// <summary>
		/// Created on first use by CountAvailableAbsenceDays and then reused.
		/// </summary>
		private EmployeeSystem employeeSystem;

		public AbsenceReasons GetAbsenceReasons()
		{
			AbsenceReasons absenceReasons = absenceReasonData.GetAbsenceReasons();
			// Translated texts are filled in for the running culture's country code. AcceptChanges
			// follows so those edits are not left as pending row changes that a later save would
			// write back.
			absenceReasons.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			absenceReasons.AcceptChanges();
			return absenceReasons;
		}

		public AbsenceReasons GetEmployeeAbsenceReasonSum(int employeeID, System.DateTime startDate, System.DateTime endDate)
		{
			AbsenceReasons reasonSum = absenceReasonData.GetEmployeeAbsenceReasonSum(employeeID, startDate, endDate);
			reasonSum.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			reasonSum.AcceptChanges();
			return reasonSum;
		}

		public AbsenceReasons GetEmployeeListAbsenceReasonSum(IList<DataRow> employeeList, System.DateTime startDate, System.DateTime endDate)
		{	
			AbsenceReasons reasonSum = absenceReasonData.GetEmployeeListAbsenceReasonSum(employeeList, startDate, endDate);
			reasonSum.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			reasonSum.AcceptChanges();
			return reasonSum;
		}

		public AbsenceReasons GetDepartmentAbsenceReasonSum(int departmentID, System.DateTime startDate, System.DateTime endDate)
		{
			AbsenceReasons reasonSum = absenceReasonData.GetDepartmentAbsenceReasonSum(departmentID, startDate, endDate);
			reasonSum.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			reasonSum.AcceptChanges();
			return reasonSum;
		}

		public Absences GetEmployeeAbsences(int employeeID)
		{
			Absences absences = data.GetEmployeeAbsences(employeeID);
			// The employee ID is stamped on the returned set so later code can tell whose absences
			// it holds.
			absences.EmployeeID = employeeID;
			return absences;
		}

		public Absences GetEmployeeAbsences(int employeeID, System.DateTime startDate)
		{
			Absences absences = data.GetEmployeeAbsences(employeeID, startDate);
			absences.EmployeeID = employeeID;
			return absences;
		}

		public Absences GetEmployeeAbsences(int employeeID, System.DateTime startDate, System.DateTime endDate, bool endDateOpen)
		{
			Absences absences = data.GetEmployeeAbsences(employeeID, startDate, endDate, endDateOpen);
			absences.EmployeeID = employeeID;
			return absences;
		}

		public Absences GetDepartmentAbsences(int departmentID, System.DateTime startDate, bool checkRegPlan)
		{
			Absences absences = data.GetDepartmentAbsences(departmentID, startDate, checkRegPlan);
			return absences;
		}

		public Absences GetDepartmentAbsences(int departmentID, System.DateTime startDate, System.DateTime endDate, bool endDateOpen, bool checkRegPlan)
		{
			Absences absences = data.GetDepartmentAbsences(departmentID, startDate, endDate, endDateOpen, checkRegPlan);
			return absences;
		}

		public Absences GetEmployeeListAbsences(IList<DataRow> employeeList, System.DateTime startDate, System.DateTime endDate, bool endDateOpen)
		{
			Absences absences = data.GetEmployeeListAbsences(employeeList, startDate, endDate, endDateOpen);
			return absences;
		}

		public void UpdateAbsences(Absences absences)
		{
			data.UpdateAbsences(absences);
		}

		public void UpdateAbsenceReasons(AbsenceReasons absenceReasons, AbsenceAlarmDefs absenceAlarmDefs,
													AbsenceReasonValidKeys absenceReasonValidKeys)
		{
			// The connection and transaction are shared by all three table updates below, so
			// reasons, alarm definitions and valid keys are committed together or not at all.
			var connection = new System.Data.SqlClient.SqlConnection(BRARALIX.Common.Configuration.ConnectionString);

			connection.Open();
			System.Data.SqlClient.SqlTransaction transaction = connection.BeginTransaction();

			try
			{
				Hashtable ht;
				Hashtable htNew;
				Hashtable htDeleted;

				// Collects ID maps for changed, new and deleted reason rows. The maps are later
				// used to remap child rows and to write the change log.
				DataHelper.GetChangedRowTables(absenceReasons, "ID", out ht, out htNew, out htDeleted);

				DataHelper.UpdateChangedRowsFromSubTable(absenceReasons, absenceAlarmDefs, "REASON_ID",
																	  ht, ref htNew, htDeleted);

				// Reasons are saved before their child tables. This gives new reasons their IDs,
				// which UpdateReasonIDs then writes into the alarm definitions and valid keys
				// through ht.
				absenceReasonData.UpdateAbsenceReasons(absenceReasons, transaction);

				absenceAlarmDefs.UpdateReasonIDs(ht);

				alarmDefData.UpdateAbsenceAlarmDefs(absenceAlarmDefs, transaction);

				absenceReasonValidKeys.UpdateReasonIDs(ht);

				reasonValidData.UpdateAbsenceReasonValidKeys(absenceReasonValidKeys, transaction);

				transaction.Commit();

				// Logging comes after Commit, so changes that are rolled back are never logged.
				LogSystem.AddAsChangesToMemLog("Absence reasons", ht, htNew, htDeleted);
			}
			catch (System.Exception ex)
			{
				// Any failure in the three updates undoes all of them before the exception goes on
				// to the caller.
				transaction.Rollback();
				throw ex;
			}
			finally
			{
				// Runs on both success and failure, so the connection is closed either way.
				connection.Close();
			}
		}

		public void UpdateAbsenceAlarms(AbsenceAlarms absenceAlarms)
		{
			alarmData.UpdateAbsenceAlarms(absenceAlarms);
		}

		public Absences GetReasonAbsences(int reasonID)
		{
			return data.GetReasonAbsences(reasonID);
		}

		public Absences GetReasonEmployeeAbsences(int reasonID, int employeeID, System.DateTime startDate, System.DateTime endDate)
		{
			return data.GetReasonEmployeeAbsences(reasonID, employeeID, startDate, endDate);
		}

		public AbsenceAlarmDefs GetAbsenceAlarmDefs()
		{
			return alarmDefData.GetAbsenceAlarmDefs();
		}

		public AbsenceAlarms GetAbsenceAlarms()
		{
			return alarmData.GetAbsenceAlarms();
		}

		public AbsenceReasonValidKeys GetAbsenceReasonValidKeys()
		{
			return reasonValidData.GetAbsenceReasonValidKeys();
		}

		public static int CountRuleAbsenceDays(DataRow absenceRow, string dayDefRule, string countryCode, HolidaysInPeriod holidays)
		{
			// MinValue and MaxValue as period bounds mean the absence's own dates are not clipped.
			return CountRuleAbsenceDays(absenceRow, System.DateTime.MinValue, System.DateTime.MaxValue, dayDefRule, countryCode, holidays);
		}

		public static int CountRuleAbsenceDays(DataRow absenceRow, System.DateTime periodStartDate, System.DateTime periodEndDate, string dayDefRule, string countryCode, HolidaysInPeriod holidays)
		{
			System.DateTime fromDate, toDate;

			fromDate = ((System.DateTime)absenceRow["DATE_FROM"]).Date;
			// An empty DATE_TO is read through DataHelper.ToDateTime with periodEndDate as
			// fallback. An open-ended absence therefore runs to the end of the period.
			toDate = DataHelper.ToDateTime(absenceRow["DATE_TO"], periodEndDate).Date;

			// Counts only the overlap of the absence and the period. If they do not overlap,
			// calcFromDate is after calcToDate and CountRuleDays returns 0.
			System.DateTime calcFromDate = CommonFunctions.DateTimeMax(fromDate, periodStartDate);
			System.DateTime calcToDate = CommonFunctions.DateTimeMin(toDate, periodEndDate);

			return CountRuleDays(calcFromDate, calcToDate, dayDefRule, countryCode, holidays);
		}

		public static int CountRuleDays(System.DateTime startDate, System.DateTime endDate, string dayDefRule, string countryCode, HolidaysInPeriod holidays)
		{
			int days = 0;

			// Both ends are inclusive. For example, a Monday-to-Friday range where every day
			// passes the rule gives 5.
			for (System.DateTime d = startDate; d <= endDate; d = d.AddDays(1))
			{
				if (dayCountsAccordingToRules(d, dayDefRule, countryCode, holidays))
					days++;
			}

			return days;
		}

		public static bool DaysCanFillContinuousPeriod(int daysLeft, DataRow absenceReasonRow, EmployeeRecord employee)
		{
			string dayDefRule = DataHelper.ToString(absenceReasonRow["DAY_DEF_AREA"]);
			// -1 means the reason sets no minimum continuous length, and then the method returns
			// true straight away.
			int minimumContinuousPeriod = DataHelper.ToInt(absenceReasonRow["MIN_CONT_DAYS"], -1);

			if (minimumContinuousPeriod > 0)
			{
				// Do procedure similar to CountAvailableAbsenceDays but:
				//
				// 1) Checking starts from a fixed reference date
				// 2) Longer period then daysLeft not needed
				//

				DateTime d = new DateTime(2011, 6, 13);
				// Walks forward day by day from the reference date. Holidays are ignored because
				// null is passed. Each day that passes the rule uses up one of daysLeft, and the
				// walk stops once daysLeft drops below zero or the minimum is reached. Example:
				// daysLeft 3 and minimum 5, with every day passing the rule, gives counted 1, 2,
				// 3. On the fourth day daysLeft becomes -1 and the walk stops at 3, so the result
				// is false.
				int daysCounted = 0;

				while (daysLeft > -1 && daysCounted < minimumContinuousPeriod)
				{
					if (dayCountsAccordingToRules(d, dayDefRule, employee.CountryCode, null))
						daysLeft--;

					// Check daysLeft > -1 => we do not check whole range after day counting has failed!

					if (daysLeft > -1)
					{
						// Onwards to point counting error (= first time count is over minimumContinuousPeriod and daysLeft)

						d = d.AddDays(1);
						// daysCounted is only increased while daysLeft is still non-negative, so
						// the day that used up the balance is not counted.
						daysCounted++;
					}
				}

				return daysCounted >= minimumContinuousPeriod;
			}

			// Has to fill true: no checking done.

			return true;
		}

		public static bool dayCountsAccordingToRules(System.DateTime date, string dayDefRule, string countryCode, HolidaysInPeriod holidays)
		{
			// With a null holidays object no date is treated as a holiday.
			bool isHoliday = false;

			if (holidays != null)
				isHoliday = holidays.CoversDate(countryCode, date);


			// An empty or null rule counts every day that is not a holiday.
			if (dayDefRule == null || dayDefRule.Length == 0)
				return !isHoliday;
			else
			{
				// A holiday is only considered when the rule contains "H". Otherwise it is
				// rejected even if its weekday matches.
				if (!isHoliday || dayDefRule.IndexOf("H") >= 0)
				{
					int weekDay = CommonFunctions.GetDayOfWeekInt(date.DayOfWeek);

					// The weekday number is looked for as a substring of the rule, so "6" anywhere
					// in the rule matches. "D" matches every weekday number below 6. Example: rule
					// "D6" counts weekday numbers 1 to 5 and 6, but not 7.
					return dayDefRule.IndexOf(weekDay.ToString()) >= 0 || (weekDay < 6 && dayDefRule.IndexOf("D") >= 0);
				}
				else
					return false;
			}
		}

		public bool RulesSetToCountAvailableAbsenceDays(DataRow absenceReasonRow)
		{
			// && binds tighter than ||. The result is true when the period type is known and
			// DAY_COUNT_RULE is set, or when MAX_DAYS_PER_ABSENCE is set, whatever the period
			// type.
			return AbsenceReasons.GetReasonPeriodType(absenceReasonRow) != AbsencePeriodType.Unknown &&
					 absenceReasonRow["DAY_COUNT_RULE"] != System.DBNull.Value ||
					 absenceReasonRow["MAX_DAYS_PER_ABSENCE"] != System.DBNull.Value;
		}


		public bool IsSamePeriod(EmployeeRecord employee, DataRow absenceReasonRow, DateTime absenceStartDate, DateTime previousStartDate)
		{
			AbsencePeriodType periodType = AbsenceReasons.GetReasonPeriodType(absenceReasonRow);

			int periodStartMonth, periodStartDay;
			// The period start month and day depend on the start type, and for one type on
			// absenceStartDate. Both end dates below are therefore computed with the same anchor.
			getPeriodStartDate(employee, absenceReasonRow, absenceStartDate, out periodStartMonth, out periodStartDay);

			DateTime periodEndDate = getPeriodEndDate(absenceStartDate, periodType, periodStartMonth, periodStartDay);
			DateTime previousEndDate = getPeriodEndDate(previousStartDate, periodType, periodStartMonth, periodStartDay);

			// Two start dates share a period exactly when their computed period end dates are
			// equal.
			return periodEndDate.Equals(previousEndDate);
		}

		public int CountAvailableAbsenceDays(EmployeeRecord employee, System.DateTime absenceStartDate, System.Data.DataRow absenceReasonRow, System.Data.DataRow exceptAbsenceRow,
														out AbsencePeriods absencePeriods, out int periodAvailableDays, out int totalTransferDays, out bool requiredContinuousPeriodFound)
		{
			int absenceReasonID = (int)absenceReasonRow["ID"];

			AbsencePeriodType periodType = AbsenceReasons.GetReasonPeriodType(absenceReasonRow);

			int periodStartMonth, periodStartDay;
			getPeriodStartDate(employee, absenceReasonRow, absenceStartDate, out periodStartMonth, out periodStartDay);

			string dayCountRule = DataHelper.ToString(absenceReasonRow["DAY_COUNT_RULE"]);
			// -1 marks any limit that is not set on the reason, and each later check tests for it.
			int maxDaysPerAbsence = DataHelper.ToInt(absenceReasonRow["MAX_DAYS_PER_ABSENCE"], -1);
			int maxAbsences = DataHelper.ToInt(absenceReasonRow["MAX_ABSENCES"], -1);
			int maxTransferPeriods = DataHelper.ToInt(absenceReasonRow["MAX_TRANSFER_PERIODS"], -1);
			int maxTransferDays = DataHelper.ToInt(absenceReasonRow["MAX_TRANSFER_DAYS"], -1);
			int maxTotalTransferDays = DataHelper.ToInt(absenceReasonRow["MAX_TOTAL_TRANSFER_DAYS"], -1);
			string dayDefRule = DataHelper.ToString(absenceReasonRow["DAY_DEF_AREA"]);
			int firstPeriodThreshold = DataHelper.ToInt(absenceReasonRow["FIRST_PERIOD_THRESHOLD"], -1);
			int firstPeriodMinDays = DataHelper.ToInt(absenceReasonRow["FIRST_PERIOD_MIN_DAYS"], -1);
			int minimumContinuousPeriod = DataHelper.ToInt(absenceReasonRow["MIN_CONT_DAYS"], -1);
			int childAge = DataHelper.ToInt(absenceReasonRow["CHILD_AGE"], -1);
			int childIllAge = DataHelper.ToInt(absenceReasonRow["CHILD_ILL_AGE"], -1);
			int childIllExtraDays = DataHelper.ToInt(absenceReasonRow["CHILD_ILL_EXTRA_DAYS"], -1);
			int singleParentMultiplyBy = DataHelper.ToInt(absenceReasonRow["SINGLE_PARENT_MULTIPLY_BY"], -1);

			// When no minimum continuous length is set, the requirement counts as met from the
			// start.
			requiredContinuousPeriodFound = minimumContinuousPeriod <= 0;


			// End day count defs

			absencePeriods = new AbsencePeriods();

			// The ledger starts with the period containing the employee's start date.
			System.DateTime firstStartDate = getPeriodStartDate(employee.StartDate, periodType, periodStartMonth, periodStartDay, 0);
			// Carry-over is allowed only from periods starting on or after this date, which lies
			// maxTransferPeriods periods before the absence's period. With no limit set, every
			// period back to the first one may transfer.
			System.DateTime firstTransferStartDate = maxTransferPeriods >= 0 ?
						getPeriodStartDate(absenceStartDate, periodType, periodStartMonth, periodStartDay, maxTransferPeriods) :
						firstStartDate;


			// The loop stops with the period that contains the absence start date.
			System.DateTime lastEndDate = getPeriodEndDate(absenceStartDate, periodType, periodStartMonth, periodStartDay);

			// One query loads all of the employee's absences for this reason across the whole
			// ledger range. Each period then filters these in memory.
			Absences absenceAbsences = GetReasonEmployeeAbsences(absenceReasonID, employee.EmployeeID, firstStartDate, lastEndDate);

			if (holidaySystem == null)
				holidaySystem = new HolidaySystem();

			HolidaysInPeriod holidays = holidaySystem.GeneratePeriodHolidays(firstStartDate, lastEndDate);


			// Day count def params

			if (employeeSystem == null)
				employeeSystem = new EmployeeSystem();

			EmployeeChildren children = employeeSystem.GetEmployeeChildren(employee.EmployeeID);
			EmployeeSinglePeriods singleParentPeriods = employeeSystem.GetEmployeeSinglePeriods(employee.EmployeeID);

			int calcAvailableDays = 0;
			int absenceCount = 0;


			totalTransferDays = 0;

			System.DateTime curStartDate = firstStartDate;
			var curEndDate = getPeriodEndDate(curStartDate, periodType, periodStartMonth, periodStartDay);

			while (curStartDate <= lastEndDate)
			{
				// True only for the period that reaches absenceStartDate, which is the last one
				// visited. Earlier periods can only produce carry-over.
				bool fallsInRange = curEndDate >= absenceStartDate;

				IDictionary<DayCountDefParamTypes, object> dcdParamsReq = getDayCountParamsReq(employee, children, childAge, childIllAge, curEndDate);

				// Allowance for this period. The extra days per ill child are added first and the
				// single-parent multiplier applied after. Example: rule 10, extra 2, one ill child
				// gives 12; a multiplier of 2 then gives 24.
				int periodDays = getDayCountAccordingToRule(dayCountRule, dcdParamsReq);
				int illChildCount = (int)dcdParamsReq[DayCountDefParamTypes.CHILD_ILL];

				if (childIllExtraDays > -1 && illChildCount > 0)
					periodDays = periodDays + (childIllExtraDays * illChildCount);

				bool singleParentHappened = singleParentPeriods.OverlapsWithPeriod(curStartDate, curEndDate);

				if (singleParentHappened && singleParentMultiplyBy > -1)
					periodDays = periodDays * singleParentMultiplyBy;

				DataRow absencePeriodRow = absencePeriods.AddNewRow(curStartDate, curEndDate);

				// exceptAbsenceRow is passed so that the absence being edited is left out of the
				// days already used.
				DataRow[] absenceRows = absenceAbsences.FindDateAbsences(curStartDate, curEndDate, exceptAbsenceRow);

				absencePeriodRow["ABSENCE_ROWS"] = absenceRows;

				int periodAbsenceDays = 0;
				// These totals are reset for each period. After the loop they hold the values of
				// the last period only, and the limits below are applied to those.
				calcAvailableDays = 0;
				absenceCount = 0;

				foreach (DataRow curAbsenceRow in absenceRows)
				{
					absenceCount++;

					int curDays;

					// A manual day count takes precedence over the rule count, which is clipped to
					// this period's bounds.
					if (curAbsenceRow["MANUAL_DAY_COUNT"] != System.DBNull.Value)
						curDays = (int)curAbsenceRow["MANUAL_DAY_COUNT"];
					else
						curDays = CountRuleAbsenceDays(curAbsenceRow, curStartDate, curEndDate, dayDefRule, employee.CountryCode, holidays);

					periodAbsenceDays = periodAbsenceDays + curDays;

					// The continuous-length check uses the absence's full count from its own
					// DATE_FROM, not the part clipped to this period.
					if (fallsInRange && !requiredContinuousPeriodFound)
					{
						int continuousDays = (int)Absences.CountAbsenceDays(curAbsenceRow, ((System.DateTime)
							curAbsenceRow["DATE_FROM"]));

						requiredContinuousPeriodFound = (continuousDays >= minimumContinuousPeriod);
					}

					// Update row v.4.2
					curAbsenceRow["TEXT"] = Absences.GetAbsenceText(curAbsenceRow, absenceReasonRow, true) + " - " + curDays;
					// The counted days are written back onto the loaded absence rows, so the
					// caller can show per-absence usage through ABSENCE_ROWS.
					curAbsenceRow["DAY_COUNT"] = curDays;
				}


				if (periodAbsenceDays != 0)
					absencePeriodRow["DAYS_USED"] = periodAbsenceDays;

				// PeriodDays

				bool dayCountRuleExists = periodDays > 0;


				// A period with no positive allowance from the rule gets no DAYS, DAYS_LEFT or
				// transfer entries.
				if (dayCountRuleExists)
				{
					int assignedPeriodDays = periodDays;

					// See counting first period...
					if (curStartDate <= employee.StartDate && firstPeriodThreshold > 0)
					{
						// Cutoff for a new starter: threshold months before period end for yearly
						// periods, otherwise threshold days. Example: a yearly period ending 31
						// December with threshold 6 gives 30 June. An employee who started 1
						// August is after the cutoff and gets FIRST_PERIOD_MIN_DAYS, or 0.
						DateTime newEmployeeDate = periodType == AbsencePeriodType.Year ? curEndDate.AddMonths(-firstPeriodThreshold) : curEndDate.AddDays(-firstPeriodThreshold);

						if (employee.StartDate > newEmployeeDate)
						{
							assignedPeriodDays = firstPeriodMinDays > 0 ? firstPeriodMinDays : 0;
						}
					}

					if (assignedPeriodDays != 0)
						absencePeriodRow["DAYS"] = assignedPeriodDays;

					// May go negative when more days were used than allowed.
					calcAvailableDays = assignedPeriodDays - periodAbsenceDays;

					if (calcAvailableDays != 0)
						absencePeriodRow["DAYS_LEFT"] = calcAvailableDays;

					if (calcAvailableDays != 0)
					{
						if (!fallsInRange)
						{
							// See counting possibilities for transfer from previous year...

							int curTransferDays = 0;
							// Carry-over comes from the remaining days of periods inside the
							// transfer window. The per-period cap applies only to a positive
							// remainder, so a negative remainder is carried as it is and lowers
							// the total.
							if (firstTransferStartDate <= curStartDate)
							{
								curTransferDays = calcAvailableDays;
								if (curTransferDays > maxTransferDays && maxTransferDays != -1)
									curTransferDays = maxTransferDays;
							}

							if (curTransferDays != 0)
							{
								totalTransferDays = totalTransferDays + curTransferDays;
								absencePeriodRow["TRANSFER_DAYS"] = curTransferDays;
							}

							// The total cap is applied after each period is added, so the running
							// total never exceeds maxTotalTransferDays.
							if (totalTransferDays > maxTotalTransferDays && maxTotalTransferDays >= 0)
								totalTransferDays = maxTotalTransferDays;

							if (totalTransferDays != 0)
								absencePeriodRow["TOTAL_TRANSFER_DAYS"] = totalTransferDays;
						}
					}
				}

				// End dates step separately from start dates. With month periods starting on day
				// 1, each end is snapped to its month's last day.
				curStartDate = getNextPeriodDate(curStartDate, periodType, false);
				curEndDate = getNextPeriodDate(curEndDate, periodType, periodStartDay == 1);
			}


			// Check if total max. days per abence is higher than available...
			if (maxDaysPerAbsence >= 0)
			{
				// Without a rule string, the per-absence maximum replaces the period balance.
				if (dayCountRule == null)
					periodAvailableDays = maxDaysPerAbsence;
				else
					periodAvailableDays = Math.Min(calcAvailableDays, maxDaysPerAbsence);
			}
			else
				periodAvailableDays = calcAvailableDays;


			// Check absence count limit

			if (maxAbsences >= 0 && absenceCount >= maxAbsences)
				periodAvailableDays = 0;

			// Example: allowance 25, used 5, carry-over 3, per-absence maximum 10.
			// periodAvailableDays becomes min(20, 10) = 10, and the method returns 13.
			return periodAvailableDays + totalTransferDays;
		}

		private void getPeriodStartDate(EmployeeRecord employee, DataRow absenceReasonRow, System.DateTime absenceStartDate, out int startMonth, out int startDay)
		{
			AbsencePeriodType periodType = AbsenceReasons.GetReasonPeriodType(absenceReasonRow);
			AbsencePeriodStartType periodStartType = AbsenceReasons.GetReasonPeriodStartType(absenceReasonRow);

			// Relative start uses the employee's start month and day. Employment start uses the
			// day after absenceStartDate. Otherwise the reason's stored month and day are used,
			// defaulting to 1 January.
			if (periodStartType == AbsencePeriodStartType.Relative)
			{
				startMonth = employee.StartDate.Month;
				startDay = employee.StartDate.Day;
			}
			else if (periodStartType == AbsencePeriodStartType.Employment)
			{
				System.DateTime localStart = absenceStartDate.AddDays(1);

				startMonth = localStart.Month;
				startDay = localStart.Day;
			}
			else
			{
				startMonth = DataHelper.ToInt(absenceReasonRow["PERIOD_START_MONTH"], 1);
				startDay = DataHelper.ToInt(absenceReasonRow["PERIOD_START_DAY"], 1);
			}
		}

		private IDictionary<DayCountDefParamTypes, object> getDayCountParamsReq(EmployeeRecord employee, EmployeeChildren children, int childAge, int childIllAge, DateTime periodEndDate)
		{
			IDictionary<DayCountDefParamTypes, object> dcdParamsReq = new Dictionary<DayCountDefParamTypes, object>();

			// AGE is -1 when no birth date is recorded. All ages and child counts are taken at the
			// period end date.
			int employeeAge = employee.BirthDate > DateTime.MinValue ? CommonFunctions.CalculateAge(employee.BirthDate, periodEndDate) : -1;
			int employeeEmployeeAge = CommonFunctions.CalculateAge(employee.StartDate, periodEndDate);
			int illChildCount;
			int childCount = children.CountChildren(periodEndDate, childAge, childIllAge, out illChildCount);

			// getDayCountAccordingToRule looks up each rule entry's parameter by key, so only
			// these four parameter types can be matched.
			dcdParamsReq.Add(DayCountDefParamTypes.AGE, employeeAge);
			dcdParamsReq.Add(DayCountDefParamTypes.EXP, employeeEmployeeAge);
			dcdParamsReq.Add(DayCountDefParamTypes.CHILD, childCount);
			dcdParamsReq.Add(DayCountDefParamTypes.CHILD_ILL, illChildCount);

			return dcdParamsReq;
		}


		private int getDayCountAccordingToRule(string dayCountRule, IDictionary<DayCountDefParamTypes, object> paramsReq)
		{
			if (dayCountRule != null && dayCountRule.Length > 0)
			{
				// The first entry must be a plain integer base allowance, or int.Parse throws.
				// Each later entry whose condition holds for paramsReq offers its own number, and
				// the largest one wins. Example: base 20 with matching entries of 22 and 25 gives
				// 25.
				string[] days = dayCountRule.Split(new char[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries);
				int readCount = int.Parse(days[0]);

				int largestDays = readCount;
				for (int i = 1; i < days.Length; i++)
				{
					DayCountDef dcd;
					double dVal;

					if (DayCountDef.TryParse(days[i], true, true, out dcd) && dcd.IsParamValueOK(paramsReq[dcd.ParamType], out dVal))
					{
						int days2 = int.Parse(dcd.NumberPart);

						if (days2 > largestDays)
							largestDays = days2;
					}
				}

				return largestDays;
			}

			// No rule means no allowance, which the caller treats as no day-count rule.
			return 0;
		}

		private System.DateTime getNextPeriodDate(System.DateTime date, AbsencePeriodType periodType, bool endDate)
		{
			if (periodType == AbsencePeriodType.Month)
			{
				// The endDate flag snaps the result to month end. Without it, a month-end date
				// such as 28 February would drift to the 28th of later months.
				if (!endDate)
					return date.AddMonths(1);
				else
					return CommonFunctions.GetMonthEndDate(date.AddMonths(1));
			}
			else
				return date.AddYears(1);
		}

		private System.DateTime getPeriodEndDate(System.DateTime date, AbsencePeriodType periodType, int startMonth, int startDay)
		{
			System.DateTime result;

			if (periodType == AbsencePeriodType.Month)
			{
				// The month period ends the day before startDay. If that is already before date,
				// it moves one month on. Example: date 20 March, startDay 15 gives 14 March, which
				// is earlier, so the result is 14 April. With startDay 1 the result is snapped to
				// 31 March. startDay must exist in date's month, or the DateTime constructor
				// throws.
				result = new System.DateTime(date.Year, date.Month, startDay).AddDays(-1);

				if (result < date)
				{
					result = result.AddMonths(1);

					if (startDay == 1)
						result = CommonFunctions.GetMonthEndDate(result);
				}
			}
			else
			{
				// Example: start 1 January with a June date gives 31 December of the previous
				// year, which is earlier, so the result becomes 31 December of date's year.
				result = new System.DateTime(date.Year, startMonth, startDay).AddDays(-1);

				if (result < date)
					result = result.AddYears(1);
			}

			return result;
		}

		private System.DateTime getPeriodStartDate(System.DateTime date, AbsencePeriodType periodType, int startMonth, int startDay, int moveBackPeriods)
		{
			System.DateTime result;

			if (periodType == AbsencePeriodType.Month)
			{
				// Example: startDay 15 with date 10 March gives 15 March, which is later, so 15
				// February. Moving back 2 more periods then gives 15 December.
				result = new System.DateTime(date.Year, date.Month, startDay);

				if (result > date)
					result = result.AddMonths(-1);

				if (moveBackPeriods > 0)
					result = result.AddMonths(-moveBackPeriods);
			}
			else
			{
				result = new System.DateTime(date.Year, startMonth, startDay);

				if (result > date)
					result = result.AddYears(-1);

				if (moveBackPeriods > 0)
					result = result.AddYears(-moveBackPeriods);
			}

			return result;
		}

		private Absences getPeriodAbsences(int reasonID, object dateFromMin, object dateFromMax, object dateToMin, object dateToMax)
		{
			return data.GetPeriodAbsences(reasonID, dateFromMin, dateFromMax, dateToMin, dateToMax);
		}

		public Hashtable FindTodaysAlarmAbsences(AbsenceAlarmDefs absenceAlarmDefs, out AbsenceAlarms absenceAlarms)
		{
			// Maps each alarm definition ID to its matching absences. Only definitions with at
			// least one match are added.
			Hashtable result = new Hashtable();
			Hashtable idKeys = new Hashtable();

			System.Text.StringBuilder sb = new System.Text.StringBuilder();

			DateTime today = DateTime.Today;

			foreach (System.Data.DataRow alarmDefRow in absenceAlarmDefs.Rows)
			{
				int absenceAlarmDefID = (int)alarmDefRow["ID"];
				int reasonID = (int)alarmDefRow["REASON_ID"];
				// PERIODS is unboxed directly as byte, so the column must hold that type. Negating
				// it below widens it to int.
				byte periods = (byte)alarmDefRow["PERIODS"];
				AbsenceAlarmPeriodType periodType = (AbsenceAlarmPeriodType)DataHelper.ToEnum(alarmDefRow["PERIOD_TYPE"],
																					typeof(AbsenceAlarmPeriodType), AbsenceAlarmPeriodType.Unknown);
				AbsenceAlarmDirection direction = (AbsenceAlarmDirection)DataHelper.ToEnum(alarmDefRow["DIRECTION"],
																					typeof(AbsenceAlarmDirection), AbsenceAlarmDirection.Unknown);
				AbsenceAlarmFromPoint fromPoint = (AbsenceAlarmFromPoint)DataHelper.ToEnum(alarmDefRow["FROM_POINT"],
																					typeof(AbsenceAlarmFromPoint), AbsenceAlarmFromPoint.Unknown);

				Absences absences = null;

				// Each supported direction and reference point sets different bounds, passed to
				// getPeriodAbsences in the order dateFromMin, dateFromMax, dateToMin, dateToMax.
				// DBNull is passed where a bound is not set. A combination not listed here leaves
				// absences null, and the definition is skipped.
				if (direction == AbsenceAlarmDirection.After && fromPoint == AbsenceAlarmFromPoint.Start)
					absences = getPeriodAbsences(reasonID, System.DBNull.Value, addToDate(today, -periods, periodType), today, System.DBNull.Value);
				else if (direction == AbsenceAlarmDirection.Before && fromPoint == AbsenceAlarmFromPoint.End)
					absences = getPeriodAbsences(reasonID, System.DBNull.Value, today, today, addToDate(today, periods, periodType));
				else if (direction == AbsenceAlarmDirection.Before && fromPoint == AbsenceAlarmFromPoint.Start)
					absences = getPeriodAbsences(reasonID, today, addToDate(today, periods, periodType), System.DBNull.Value, System.DBNull.Value);
				else
				{
					if (direction == AbsenceAlarmDirection.After && fromPoint == AbsenceAlarmFromPoint.End)
					{
						// After-end alarms search a 10-day window of DATE_TO values ending at the
						// given number of periods before today.
						System.DateTime d = addToDate(today, -periods, periodType);

						absences = getPeriodAbsences(reasonID, System.DBNull.Value, System.DBNull.Value,
																					d.AddDays(-10), d);
					}
				}

				if (absences != null && absences.Rows.Count > 0)
				{
					result.Add(absenceAlarmDefID, absences);

					foreach (System.Data.DataRow absenceRow in absences.Rows)
					{
						int absenceID = (int)absenceRow["ID"];

						// An absence matched by more than one definition appears only once in the
						// ID list used to load existing alarms.
						if (!idKeys.ContainsKey(absenceID))
						{
							idKeys.Add(absenceID, null);

							if (sb.Length > 0)
								sb.Append(",");

							sb.Append(absenceID);
						}
					}
				}
			}

			// Existing alarms are loaded in one call for all matched absence IDs. With no matches
			// an empty set is returned, so the out value is never null.
			if (sb.Length > 0)
				absenceAlarms = alarmData.GetAbsenceAlarms(sb.ToString());
			else
				absenceAlarms = new AbsenceAlarms();

			return result;
		}

		private System.DateTime addToDate(System.DateTime date, int periods, AbsenceAlarmPeriodType periodType)
		{
			if (periodType == AbsenceAlarmPeriodType.Days)
				return date.AddDays(periods);
			else if (periodType == AbsenceAlarmPeriodType.Months)
				return date.AddMonths(periods);
			else if (periodType == AbsenceAlarmPeriodType.Weeks)
				return date.AddDays(periods * 7);
			// ReSharper disable once LocalizableElement
			else throw new System.ApplicationException("Unknown period type");
		}

		public void UpdatePayPlans(Absences absences, AbsenceReasons absenceReasons,
											System.DateTime startDate, System.DateTime endDate,
											AbsencePayPlan.CheckWorkDay isWorkDay, AbsencePayPlan.CheckHoliday isHoliday)
		{
			foreach (DataRow row in absences.Rows)
			{
				UpdatePayPlans(row, absenceReasons, startDate, endDate, isWorkDay, isHoliday);
			}
		}

		public void UpdatePayPlans(DataRow absenceRow, AbsenceReasons absenceReasons,
											System.DateTime startDate, System.DateTime endDate,
											AbsencePayPlan.CheckWorkDay isWorkDay, AbsencePayPlan.CheckHoliday isHoliday)
		{
			int reasonID = (int)absenceRow["REASON_ID"];
			DataRow reasonRow = absenceReasons.Rows.Find(reasonID);

			int prevDaysToCount = DataHelper.ToInt(reasonRow["COUNT_PREV_EVENT_DAYS"], 0);

			AbsencePayPlan absencePayPlan = absenceReasons.GetAbsencePayPlan(reasonID);

			DateTime dateFrom, dateTo;

			dateFrom = ((System.DateTime)absenceRow["DATE_FROM"]).Date;
			// An open DATE_TO falls back to endDate, and any later end is clipped to endDate.
			dateTo = CommonFunctions.DateTimeMin(DataHelper.ToDateTime(absenceRow["DATE_TO"], endDate), endDate).Date;

			int employeeID = (int)absenceRow["EMPLOYEE_ID"];
			// Earlier linked absence days are needed only when the plan spans more than one day
			// and the reason counts previous events.
			int maxPeriodDays = absencePayPlan.GetMaxPeriodProcentDays() - 1;

			IList<DateTime> prevPayPlanDates = null;

			if (prevDaysToCount > 0 && maxPeriodDays > 0)
			{
				prevPayPlanDates = readPrevAbsenceDates(absenceRow, prevDaysToCount, maxPeriodDays, absenceReasons, startDate, endDate);
			}

			// Absences ending before the plan window get no pay plan.
			if (dateTo >= startDate)
			{
				absencePayPlan.CalculatePeriodProcents(dateFrom, dateTo, prevPayPlanDates, isWorkDay, isHoliday, employeeID);

				// A row that was unchanged is accepted again after PAY_PLAN is set, so the
				// calculation alone does not mark it as modified.
				bool acceptChanges = absenceRow.RowState == DataRowState.Unchanged; // Don't modify status

				absenceRow["PAY_PLAN"] = absencePayPlan;

				if (acceptChanges)
					absenceRow.AcceptChanges();
			}
		}

		private IList<DateTime> readPrevAbsenceDates(DataRow absenceRow, int prevDaysToCount, int maxDaysInPayPlan,
																			AbsenceReasons absenceReasons,
																			System.DateTime planStartDate, System.DateTime planEndDate)
		{
			System.DateTime fromDate = ((System.DateTime)absenceRow["DATE_FROM"]).Date;
			int employeeID = (int)absenceRow["EMPLOYEE_ID"];


			IList<DateTime> result = new List<DateTime>();

			if (prevDaysToCount > 0 && maxDaysInPayPlan > 0)
			{
				bool haveMore = true;

				// The row must belong to an Absences table. That table serves as the in-memory
				// search source while the window lies inside the plan dates.
				Absences absences = (Absences)absenceRow.Table;

				while (haveMore)
				{
					int daysProcessed = prevDaysToCount;

					// Searches the prevDaysToCount days just before fromDate. Example: 3 days
					// before an absence starting on the 10th gives the 7th to the 9th.
					DateTime seekFrom = fromDate.AddDays(-daysProcessed);
					DateTime seekTo = fromDate.AddDays(-1);

					string filter = null;
					Absences seekSource;

					// Check if search dates are within current plan dates

					if (seekFrom >= planStartDate)
					{
						filter = absences.GetFindPeriodAbsencesFilter(employeeID, seekFrom, seekTo.AddDays(1), null);
						seekSource = absences;
					}
					else
					{
						// Windows starting before the plan are loaded from the database, and the
						// null filter then lets every loaded row through.
						seekSource = GetEmployeeAbsences(employeeID, seekFrom, seekTo, false);
					}


					if (seekSource.Rows.Count > 0)
					{
						// Process previous absences 

						DataView view = new DataView(seekSource);
						view.RowFilter = filter;
						// Newest absences come first, so days are collected backwards from the
						// most recent linked absence.
						view.Sort = string.Format("{0} DESC", "DATE_FROM");

						bool foundAbsence = false;

						foreach (DataRowView rowView in view)
						{
							DataRow prevAbsenceRow = rowView.Row;

							if (prevAbsenceCounts(prevAbsenceRow, absenceRow, absenceReasons))
							{
								foundAbsence = true;

								DateTime prevDateFrom = ((System.DateTime)prevAbsenceRow["DATE_FROM"]).Date;
								// A counted previous absence must have a DATE_TO, because the
								// value is cast without a null check.
								DateTime prevDateTo = ((System.DateTime)prevAbsenceRow["DATE_TO"]).Date;
								DateTime v = prevDateTo;

								while (v >= prevDateFrom  && result.Count < maxDaysInPayPlan)
								{
									result.Add(v);
									v = v.AddDays(-1);
								}

								// The next window is searched just before this absence's start.
								// Linked absences therefore chain back until a gap longer than
								// prevDaysToCount or the day limit is reached.
								fromDate = prevDateFrom;

								if (result.Count >= maxDaysInPayPlan)
									haveMore = false;
							}
						}

						if (!foundAbsence)
							haveMore = false;
						// Otherwise can get in infinite loop!
					}
					else
						haveMore = false;
				}
			}

			((List<DateTime>)result).Reverse();

			return result;
		}

		private bool prevAbsenceCounts(DataRow prevAbsenceRow, DataRow absenceRow, AbsenceReasons absenceReasons)
		{
			bool absenceCounts = false;

			int reasonID = (int)absenceRow["REASON_ID"];
			int prevReasonID = (int)prevAbsenceRow["REASON_ID"];

			// A previous absence is linked when it has the same reason, or a different reason of
			// the same reason type.
			if (prevReasonID == reasonID)
				absenceCounts = true;
			else
			{
				DataRow reasonRow = absenceReasons.Rows.Find(reasonID);
				DataRow prevReasonRow = absenceReasons.Rows.Find(prevReasonID);

				if (AbsenceReasons.GetReasonType(prevReasonRow) == AbsenceReasons.GetReasonType(reasonRow))
					absenceCounts = true;
			}

			return absenceCounts;
		}

		public void UpdateAbsenceDaysHours(ref Absences absences, AbsenceReasons absenceReasons, DateTime defaultDateTo, string countryCode)
		{
			foreach (DataRow absenceRow in absences.Rows)
			{
				UpdateAbsenceDayHourCount(absenceRow, absenceReasons, defaultDateTo, countryCode);
			}
		}

		public void UpdateAbsenceDayHourCount(DataRow absenceRow, AbsenceReasons absenceReasons, DateTime defaultDateTo, string countryCode)
		{
			// Same pattern as UpdatePayPlans: the stored counts are refreshed without changing the
			// row's state when it was unchanged.
			bool acceptChanges = absenceRow.RowState == DataRowState.Unchanged; // Don't modify status

			absenceRow["DAY_COUNT"] = CountAbsenceRuleDays(absenceRow, absenceReasons, countryCode, defaultDateTo);
			absenceRow["HOUR_COUNT"] = Absences.CountAbsenceHours(absenceRow);

			if (acceptChanges)
				absenceRow.AcceptChanges();
		}


		public object CountAbsenceRuleDays(DataRow absenceRow, AbsenceReasons absenceReasons, string countryCode, DateTime defaultDateTo)
		{
			int reasonID = (int)absenceRow["REASON_ID"];
			DataRow reasonRow = absenceReasons.Rows.Find(reasonID);

			string dayDefRule = DataHelper.ToString(reasonRow["DAY_DEF_AREA"]);
			DateTime fromDate, toDate;

			fromDate = (System.DateTime)absenceRow["DATE_FROM"];
			toDate = DataHelper.ToDateTime(absenceRow["DATE_TO"], defaultDateTo);

			if (holidaySystem == null)
				holidaySystem = new HolidaySystem();

			// Holidays are generated from DATE_FROM to the end date, even when a manual count is
			// returned below.
			HolidaysInPeriod holidays = holidaySystem.GeneratePeriodHolidays(fromDate, toDate);

			// Returns the stored manual count as it is, otherwise the rule count as an int, with
			// no lower clip and an upper clip at toDate.
			if (absenceRow["MANUAL_DAY_COUNT"] != System.DBNull.Value)
				return absenceRow["MANUAL_DAY_COUNT"];
			else
				return CountRuleAbsenceDays(absenceRow, System.DateTime.MinValue, toDate, dayDefRule, countryCode, holidays);
		}

		public void AbsenceFrequencyValidate(object sender, EmployeeRecord employee, int reasonID, DataRow currentAbsenceRow, Absences currentAbsences,
															AbsenceReasons absenceReasons, AbsenceReasonValidKeys absenceReasonValidKeys,
															System.DateTime startDate, System.DateTime endDate, bool hasEndDate,
															bool partOfDay, bool restOfDay,
															out bool error, out int maxOtherEvents, out int periodLength, out AbsenceValidationPeriodType periodType,
															out int otherAbsenceCount, out string otherAbsenceDesc)
		{
			// Check if reason has period limits

			DataRow reasonRow = absenceReasons.Rows.Find(reasonID);

			// The check runs only when the reason sets a maximum, a positive period length, a
			// known period type and at least one validation key.
			maxOtherEvents = DataHelper.ToInt(reasonRow["VALID_MAX_EVENTS"], -1);
			periodLength = DataHelper.ToInt(reasonRow["VALID_PERIODS"], -1);
			periodType = AbsenceReasons.GetReasonValidPeriodType(reasonRow);
			string validFrequencyKeys = absenceReasonValidKeys.GetReasonValidKeyString(reasonID);


			// Find other absences after start and ever ending, where checked reason is OR in validation..

			if (maxOtherEvents >= 0 && periodLength > 0 && periodType != AbsenceValidationPeriodType.Unknown &&
				 validFrequencyKeys.Length > 0)
			{
				System.DateTime rawEarliestFind = System.DateTime.MaxValue;

				if (currentAbsences != null)
				{
					// The original DATE_FROM values are used, so edits not yet saved do not move
					// the database window.
					rawEarliestFind = currentAbsences.FindMinDateFrom(DataRowVersion.Original);
				}

				DateTime fromDateVal = periodType == AbsenceValidationPeriodType.Days ?
						startDate.AddDays(-periodLength) : startDate.AddMonths(-periodLength);

				// The database query ends the day before the earliest in-memory absence, or before
				// startDate, whichever is earlier. Absences held in memory are then taken from
				// currentAbsences, so they are not counted twice.
				DateTime findToDate = rawEarliestFind < startDate ? rawEarliestFind.AddDays(-1) : startDate.AddDays(-1);

				// Fetch absences from database
				Absences otherAbsences = data.GetAbsencesMultipleReasons(employee.EmployeeID, fromDateVal, findToDate, validFrequencyKeys);

				if (currentAbsences != null)
				{
				    // In-memory absences from the lookback start up to startDate are merged in.
				    // currentAbsenceRow is passed so the absence being validated is kept out of
				    // its own count.
				    var find = currentAbsences.FindAbsences(employee.EmployeeID, fromDateVal, startDate, currentAbsenceRow,
				                                            validFrequencyKeys);

					otherAbsences = (Absences)DataHelper.MergeTableRows(otherAbsences, currentAbsences, find.GetEnumerator(), false, false);
				}

				// Update absence text with info from new reasons
				otherAbsences.UpdateAbsenceText(absenceReasons);

				// Return found absences

				otherAbsenceDesc = Absences.GetAbsenceText(otherAbsences.Rows.GetEnumerator());
				otherAbsenceCount = otherAbsences.Rows.Count;

				// Example: with VALID_MAX_EVENTS 2, three matching absences in the window flag an
				// error.
				error = otherAbsenceCount > maxOtherEvents;
			}
			else
			{
				otherAbsenceDesc = null;
				otherAbsenceCount = 0;
				error = false;
			}
		}
	}
}
