/*
 * Checks working-time agreements against per-country limits and adjusts a plan around holidays.
 * GetCountryRules picks the rule set from a country code. Validation overrides call the base check
 * first, then call raiseValidationEvent for each broken limit; that helper adds a country-prefixed
 * message to the caller's list and, when events are on, lets a subscriber stop further checks. The
 * static ApplyHolidayRules walks every plan row and day in a range. It looks holidays up in a
 * hashtable and hands each holiday to that row's country rules, together with whether the day
 * before was also a holiday.
 */
using System;
using System.Collections.Generic;
using System.Text;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.BusinessRules
{
	/// <summary>
	/// A handler sets stop to true to end validation at the current violation; the validating
	/// method then returns false at once.
	/// </summary>
	public delegate void RuleValidationErrorHandler(object data, string error, out bool stop);
	public abstract class Rules
	{
		/// <summary>
		/// Raised only when withEvents is true; in that mode a subscriber is required, or
		/// raiseValidationEvent throws ApplicationException.
		/// </summary>
		public event RuleValidationErrorHandler RuleValidationError;

		private bool withEvents;
		public Rules(bool withEvents)
		{
			this.withEvents = withEvents;
		}

		/// <summary>
		/// Always sets error and adds the message, so errorMessages must not be null. A message for
		/// country "LT" becomes "LT: " plus the message; a null country leaves it unchanged.
		/// Returns false only when a handler set stop, which makes callers return false
		/// immediately. Without events it always returns true, so every violation is collected.
		/// </summary>
		protected bool raiseValidationEvent(object data, string country, string message, ref bool error, ref IList<string> errorMessages)
		{
			string msg = (country != null) ?  string.Format("{0}: {1}", country, message) : message;
			error = true;
			errorMessages.Add(msg);
			bool stop = false;
			if (this.withEvents)
			{
				if (RuleValidationError != null)
					RuleValidationError(data, msg, out stop);
				else
					throw new ApplicationException("Event RuleValidationError must be implemented.");
			}

			return !stop;
		}
		/// <summary>
		/// Any code other than LT, NO or SE, including null, falls to CommonRules, which reports no
		/// errors and changes nothing.
		/// </summary>
		public static Rules GetCountryRules(string countryCode, bool withEvents)
		{
			switch (countryCode)
			{
				case "LT":
					return new JALLEVIO.BRARALIX.BusinessRules.LT.RulesLT(withEvents);
				case "NO":
					return new JALLEVIO.BRARALIX.BusinessRules.NO.RulesNO(withEvents);
				case "SE":
					return new JALLEVIO.BRARALIX.BusinessRules.SE.RulesSE(withEvents);
				default:
					return new CommonRules(withEvents);
			}
		}
		/// <summary>
		/// Apply country specific rules for a date range
		/// </summary>
		public static void ApplyHolidayRules(ref Plan plan, DateTime startDate, DateTime endDate, System.Collections.Hashtable holidayCells)
		{
			// The loop below is inclusive, so with the extra day it reaches one day past endDate.
			// For a range from the 1st to the 3rd it visits the 1st through the 4th; a holiday on
			// the 4th still reaches the country rule, which for LT edits the 3rd.
			endDate = endDate.AddDays(1);
			foreach (System.Data.DataRow planRow in plan.Rows)
			{
				// The direct cast needs a string; a DBNull country code throws
				// InvalidCastException.
				string countryCode = (string)planRow["COUNTRY_CODE"];
				System.Data.DataRow holidayRow = null;
				// Created without events, so no subscriber is needed here.
				Rules rules = GetCountryRules(countryCode, false);
				for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
				{
					string dateStr = date.ToString("yyyy-MM-dd");
					string prevDateStr = date.AddDays(-1).ToString("yyyy-MM-dd");
					
					// holidayRow from this lookup is overwritten by the next call; only the
					// current day's holiday row is passed on.
					var prevDayHoliday = isHoliday(holidayCells, countryCode, prevDateStr, out holidayRow);
					if (isHoliday(holidayCells, countryCode, dateStr, out holidayRow))
					{
						rules.ApplyHolidayRules(plan, planRow, date, prevDayHoliday, holidayRow);
					}
				}
			}    
		}
		/// <summary>
		/// The key joins the country code and the yyyy-MM-dd date with an underscore. Any value
		/// stored under it must be a DataRow, or the cast throws.
		/// </summary>
		private static bool isHoliday(System.Collections.Hashtable holidayCells, string countryCode, string fieldName, out System.Data.DataRow holidayRow)
		{
			string key = string.Format("{0}_{1}", countryCode, fieldName);
			if (holidayCells.ContainsKey(key))
			{
				holidayRow = (System.Data.DataRow)holidayCells[key];
				return true;
			}
			holidayRow = null;
			return false;
		}
		/// <summary>
		/// The day arrays are indexed by (int)DayOfWeek, with Sunday at 0 and Saturday at 6.
		/// Returns true when no rule was broken.
		/// </summary>
		public abstract bool ValidateAgreement(int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> errorMessages);
		/// <summary>
		/// Checks the agreement over a whole cycle of weeks rather than a single week.
		/// </summary>
		public abstract bool ValidateAgreement(double totalAgreementHours, int weeksInCycle, ref IList<string> errorMessages);
		public abstract bool ValidateWorkPlan(Plan workPlan, out IList<string> errorMessages);
		public abstract void ApplyHolidayRules(Plan plan, System.Data.DataRow planRow, DateTime date, bool prevDayHoliday, System.Data.DataRow holidayRow);
	}

	/// <summary>
	/// Baseline rule set: both agreement checks pass and no holiday change is made, so country
	/// overrides start from a clean error flag.
	/// </summary>
	class CommonRules : Rules
	{
		public CommonRules(bool withEvents)
			: base(withEvents)
		{
		}


		public override bool ValidateAgreement(int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> errorMessages)
		{
			return true;
		}

		public override bool ValidateAgreement(double totalAgreementHours, int weeksInCycle, ref IList<string> errorMessages)
		{
			return true;
		}

		public override bool ValidateWorkPlan(Plan workPlan, out IList<string> errorMessages)
		{
			bool error = false;
			errorMessages = new List<string>();
			return !error;
		}

		public override void ApplyHolidayRules(Plan plan, System.Data.DataRow planRow, DateTime date, bool prevDayHoliday, System.Data.DataRow holidayRow)
		{
		}
	}
}

namespace JALLEVIO.BRARALIX.BusinessRules.LT
{
	internal class RulesLT : CommonRules
	{
		const string COUNTRY = "LT";
		const double FULL_WORK_DAY_HOURS = 7.0;
		public RulesLT(bool withEvents)
			: base(withEvents)
		{
		}

		public override bool ValidateAgreement(int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> errorMessages)
		{
			// The base check always returns true, so error starts as false here.
			var error = !base.ValidateAgreement(weekNr, agreementHours, dayHours, dayBreakHours, dayRestHours, maxRestHours, ref errorMessages);

			if (agreementHours > 40)
				if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("WorkTimeWeekNoLonger", 40),
					ref error, ref errorMessages))
					return false;

			if (dayHours[(int)DayOfWeek.Saturday] > 5)
				if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("WorkTimeSatNoLonger", 5),
					ref error, ref errorMessages))
					return false;

			if (dayHours[(int)DayOfWeek.Sunday] > 0)
				if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetString("SundayFree"),
					ref error, ref errorMessages))
					return false;

			for (DayOfWeek dow = DayOfWeek.Sunday; dow <= DayOfWeek.Saturday; dow++)
			{
				string dayName = CommonFunctions.GetWeekDayName(dow, true);

				double breakHours = dayBreakHours[(int)dow];
				// A value of -1 means there is no break to check for that day; the rest-time check
				// below still runs for every day.
				if (breakHours != -1)
				{
					if (breakHours < 0.5)
						if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("BreakNoLess", 0.5, dayName),
							ref error, ref errorMessages))
							return false;

					if (breakHours > 2)
						if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("BreakNoMore", 2, dayName),
							ref error, ref errorMessages))
							return false;
				}

				// Every day, including Sunday, needs at least 11 hours of rest.
				if (dayRestHours[(int)dow] < 11)
					if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("DayRestTimeNoLess", 11, dayName),
						ref error, ref errorMessages))
						return false;
			}

			// The actual maxRestHours value is passed into the message next to the 35-hour
			// minimum.
			if (maxRestHours < 35)
				if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("WeekRestTimeNoLess", 35, maxRestHours),
					ref error, ref errorMessages))
					return false;

			return !error;
		}

		public override bool ValidateAgreement(double totalAgreementHours, int weeksInCycle, ref IList<string> errorMessages)
		{
			var error = !base.ValidateAgreement(totalAgreementHours, weeksInCycle, ref errorMessages);

			return !error;
		}

		public override bool ValidateWorkPlan(Plan workPlan, out IList<string> errorMessages)
		{
			throw new Exception("The method or operation is not implemented.");
		}

		public override void ApplyHolidayRules(Plan plan, System.Data.DataRow planRow, DateTime date, bool prevDayHoliday, System.Data.DataRow holidayRow)
		{
			// Only the day before a run of holidays is changed. A holiday that follows another
			// holiday leaves its previous day alone.
			if (!prevDayHoliday)
			{
				string prevDayStr = date.AddDays(-1).ToString("yyyy-MM-dd");
				// Plan columns are named by date in yyyy-MM-dd form; a previous day outside the
				// plan's columns is skipped.
				if (plan.Columns.Contains(prevDayStr))
				{
					string timeStr = DataHelper.ToString(planRow[prevDayStr]);
					if (!CommonFunctions.IsZeroTimeString(timeStr))
					{
						TimeStringCol col = new TimeStringCol(timeStr);
						if (col.IsValid)
						{
							// Entries of 7 hours or more lose one hour, so an 8-hour day becomes 7
							// and exactly 7 becomes 6. A 6.5-hour day is not changed.
							if (col.Length.TotalHours >= 7)
							{
								col.Shorten(new TimeSpan(1, 0, 0));
								planRow[prevDayStr] = col.ToString();
                            }
						}
					}
				}
			}

		}

	}
}

namespace JALLEVIO.BRARALIX.BusinessRules.SE
{
	internal class RulesSE : CommonRules
	{
		const string COUNTRY = "SE";
		public RulesSE(bool withEvents)
			: base(withEvents)
		{
		}

		public override bool ValidateAgreement(int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> errorMessages)
		{
			var error = !base.ValidateAgreement(weekNr, agreementHours, dayHours, dayBreakHours, dayRestHours, maxRestHours, ref errorMessages);


			// Unlike the LT and NO checks, the handler receives null as data instead of the week
			// number.
			if (agreementHours > 45)
				if (!raiseValidationEvent(null, COUNTRY, Resources.GetStringFormat("WorkTimeWeekNoLonger", 45),
					ref error, ref errorMessages))
					return false;

			return !error;
		}

		public override bool ValidateAgreement(double totalAgreementHours, int weeksInCycle, ref IList<string> errorMessages)
		{
			var error = !base.ValidateAgreement(totalAgreementHours, weeksInCycle, ref errorMessages);

			// This is double division. With weeksInCycle of 0, any positive total gives Infinity
			// and fails the check, while a total of 0 gives NaN and passes.
			double avgHours = totalAgreementHours / weeksInCycle;

			// For example, 168 hours over 4 weeks averages 42, which exceeds 40 and raises an
			// error.
			if (avgHours > 40)
				if (!raiseValidationEvent(null, COUNTRY, Resources.GetStringFormat("WorkTimeWeekAvgNoLonger", 40),
					ref error, ref errorMessages))
					return false;

			return !error;
		}

		public override bool ValidateWorkPlan(Plan workPlan, out IList<string> errorMessages)
		{
			throw new Exception("The method or operation is not implemented.");
		}

		public override void ApplyHolidayRules(Plan plan, System.Data.DataRow planRow, DateTime date, bool prevDayHoliday, System.Data.DataRow holidayRow)
		{
		}

	}
}

namespace JALLEVIO.BRARALIX.BusinessRules.NO
{
	internal class RulesNO : CommonRules
	{
		const string COUNTRY = "NO";
		public RulesNO(bool withEvents)
			: base(withEvents)
		{
		}

		public override bool ValidateAgreement(int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> errorMessages)
		{
			var error = !base.ValidateAgreement(weekNr, agreementHours, dayHours, dayBreakHours, dayRestHours, maxRestHours, ref errorMessages);


			for (DayOfWeek dow = DayOfWeek.Sunday; dow <= DayOfWeek.Saturday; dow++)
			{
				// Each day of the week is checked on its own against the 9-hour limit, so several
				// days can each add a message.
				if (dayHours[(int)dow] > 9)
					if (!raiseValidationEvent(weekNr, COUNTRY, Resources.GetStringFormat("WorkTimeDayNoLonger", 9, CommonFunctions.GetWeekDayName(dow, true)),
						ref error, ref errorMessages))
						return false;
			}
			return !error;
		}

		public override bool ValidateAgreement(double totalAgreementHours, int weeksInCycle, ref IList<string> errorMessages)
		{
			var error = !base.ValidateAgreement(totalAgreementHours, weeksInCycle, ref errorMessages);

			// The limit grows with the cycle length: 4 weeks allow 150 hours, so a total of 151
			// raises an error.
			double agreementLimit = 37.5 * weeksInCycle;
			if (totalAgreementHours > agreementLimit)
				if (!raiseValidationEvent(null, COUNTRY, Resources.GetStringFormat("WorkTimeWeekCycleNoLonger", agreementLimit, weeksInCycle),
					ref error, ref errorMessages))
					return false;

			return !error;
		}

		public override bool ValidateWorkPlan(Plan workPlan, out IList<string> errorMessages)
		{
			throw new Exception("The method or operation is not implemented.");
		}

		public override void ApplyHolidayRules(Plan plan, System.Data.DataRow planRow, DateTime date, bool prevDayHoliday, System.Data.DataRow holidayRow)
		{
		}

	}
}
