/*
 * Holds an absence pay plan: a starting percentage plus optional steps that switch to another
 * percentage from a given absence day on. A plan is built either from a fixed percentage or by
 * parsing a comma-separated string such as "100,80(>10)", and ToString writes it back in the same
 * form. CalculatePeriodProcents must run before the GetCalculated… methods. It walks the
 * employee's absence dates, counts the qualifying days, and maps each step onto the calendar date
 * where it begins. The lookups then take the latest step date on or before the queried date, and
 * fall back to the starting percentage when there is none.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Globalization;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Plan vyplaty za neprítomnosť.
	/// </summary>
	public class AbsencePayPlan
	{
		#region private fields
		/// <summary>
		/// Percentage paid from the first absence day until the first step applies; it is checked
		/// to lie between 0 and 100 when parsed from a string.
		/// </summary>
		private double startProcent;
		/// <summary>
		/// Set false when parsing fails; stays true for the fixed-percentage and empty-string
		/// constructors.
		/// </summary>
		private bool isValid;
		/// <summary>
		/// Step table keyed by the first counted absence day on which its percentage applies, which
		/// is the parsed "(&gt;n)" value plus one; it stays null until a step is added.
		/// </summary>
		private SortedDictionary<int, double> periodProcents;
		/// <summary>
		/// Filled by CalculatePeriodProcents with the calendar date on which each step starts and
		/// that step's percentage.
		/// </summary>
		private SortedDictionary<DateTime, double> calculatedProcents;
		private bool payOverAgreed;
		private bool payOT;
		private bool payUT;
		private bool payShift;
		private bool payOverlappingRegTime;
		private bool countWorkDays;
		/// <summary>
		/// Only set through the full constructor; when true, days reported by the CheckHoliday
		/// delegate do not count toward step thresholds.
		/// </summary>
		private bool excludeHolidays;
		#endregion

		#region public properties

		/// <summary>
		/// indicate whereas paymeant is generated -> is calculated
		/// </summary>
		public bool IsDateDependant
		{
			// True as soon as any step exists, because the table is only created together with its
			// first entry.
			get { return (periodProcents != null); }
		}

		public bool IsValid
		{
			get { return isValid; }
		}

		public double StartProcent
		{
			get { return startProcent; }
		}

		public SortedDictionary<int, double> PeriodProcents
		{
			get { return periodProcents; }
		}

		/// <summary>
		/// vyplácať i nad dohodnutý rozsah hodín
		/// </summary>
		public bool PayOverAgreed
		{
			get { return payOverAgreed; }
			set { this.payOverAgreed = value; }
		}

		/// <summary>
		/// vyplácať OT slienky
		/// </summary>
		public bool PayOT
		{
			get { return payOT; }
			set { this.payOT = value; }
		}

		/// <summary>
		/// vyplácať UT slienky
		/// </summary>
		public bool PayUT
		{
			get { return payUT;}
			set { this.payUT = value; }
		}

		/// <summary>
		/// vyplácať osobné príplatky  k zmienam
		/// </summary>
		public bool PayShift
		{
			get { return payShift; }
			set { this.payShift = value; }
		}

		/// <summary>
		/// vyplácať sviatok prekrývajúci sa s REG
		/// </summary>
		public bool PayOverlappingRegTime
		{
			get { return payOverlappingRegTime; }
			set { this.payOverlappingRegTime = value; }
		}

		/// <summary>
		/// do doby neprítomnosti počítať len pracovné dni
		/// </summary>
		public bool CountWorkDays
		{
			get { return countWorkDays; }
			set { this.countWorkDays = value; }
		}
		#endregion

		#region public methods

		/// <summary>
		/// Returns false and leaves the table unchanged when a step already starts on the same day;
		/// split turns that result into an invalid plan.
		/// </summary>
		public bool AddPeriodProcent(int startDay, double procent)
		{
			if (this.periodProcents == null)
			{
				this.periodProcents = new SortedDictionary<int,double>();
			}

			if (!this.periodProcents.ContainsKey(startDay))
			{
				this.periodProcents.Add(startDay, procent);
				return true;
			}
			else
			{
				return false; // exists
			}
		}
		#endregion

		#region constructors

		/// <summary>
		/// constructor for fixed pay period plan
		/// </summary>
		public AbsencePayPlan(double startProcent)
		{
			this.startProcent = startProcent;
			this.isValid = true;
		}

		/// <summary>
		/// constructor for date and cumuilated dependant pay plans
		/// </summary>
		public AbsencePayPlan(string payPlanString)
		{
			// A null or empty string yields a valid plan that pays 0% and has no steps.
			if (payPlanString == null || payPlanString.Length == 0)
			{
				this.startProcent = 0;
				this.isValid = true;
				return;
			}
			this.split(payPlanString);
		}

		/// <summary>
		/// pre zapis do db
		/// </summary>
		public AbsencePayPlan(string payPlanString, bool payOverAgreed, bool payOT, bool payUT, bool payShift, bool payOverlappingRegTime, bool countWorkDays, bool excludeHolidays)
			: this (payPlanString)
		{
			// nastavenie ostatných atributov
			this.payOverAgreed = payOverAgreed;
			this.payOT = payOT;
			this.payUT = payUT;
			this.payShift = payShift;
			this.payOverlappingRegTime = payOverlappingRegTime;
			this.countWorkDays = countWorkDays;
			this.excludeHolidays = excludeHolidays;
		}
		#endregion

		/// <summary>
		/// Callbacks supplied by the caller that decide, per date and employee, whether a day is a
		/// work day or a holiday.
		/// </summary>
		public delegate bool CheckWorkDay(DateTime date, int employeeID);
		public delegate bool CheckHoliday(DateTime date, int employeeID);

		/// <summary>
		/// Appends every date from absenceStartDate to absenceEndDate to prevAbsenceDates (a new
		/// list when null, otherwise the caller's own list), then counts the dates in list order
		/// and skips excluded days. When the count reaches the next step's key, that date is
		/// recorded with the step's percentage. Example: steps {11: 80}, 4 earlier dates and a
		/// 10-day absence give 14 dates, and the 11th counted date starts 80%. Each delegate is
		/// only called when its flag is set. Returns this.
		/// </summary>
		public AbsencePayPlan CalculatePeriodProcents(DateTime absenceStartDate, DateTime absenceEndDate, IList<DateTime> prevAbsenceDates, CheckWorkDay isWorkDay, CheckHoliday isHoliday, int employeeID)
		{
			if (this.periodProcents != null && this.periodProcents.Count > 0)
			{
				this.calculatedProcents = new SortedDictionary<DateTime, double>();
				SortedDictionary<int, double>.Enumerator e = this.periodProcents.GetEnumerator();
				// Positions the enumerator on the smallest step; the loop only compares against
				// e.Current and advances after each match.
				e.MoveNext();
				int dayCount = 0;

				if (prevAbsenceDates == null)
				{
                    prevAbsenceDates = new List<DateTime>();
				}

				// pridať dni z tohto
				for (DateTime d = absenceStartDate; d <= absenceEndDate; d = d.AddDays(1))
				{
					prevAbsenceDates.Add(d);
				}

				foreach (DateTime d in prevAbsenceDates)
				{
					if (!this.excludeHolidays || !isHoliday(d, employeeID))
					{
						if (this.countWorkDays)
						{
							if (isWorkDay(d, employeeID))
							{
								dayCount = dayCount + 1;
							}
						}
						else
						{
							dayCount = dayCount + 1;
						}
					}

					// Steps are consumed in ascending order, so a step whose threshold is never
					// reached gets no date.
					if (dayCount == e.Current.Key)
					{
						this.calculatedProcents.Add(d, e.Current.Value);
						e.MoveNext();
					}
				}
			}
			return this;
		}

		/// <summary>
		/// Returns the percentage of the latest calculated step date on or before date, otherwise
		/// startProcent. Example: steps on Mar 11 (80) and Mar 21 (60): Mar 15 gives 80, Mar 25
		/// gives 60, Mar 5 gives startProcent.
		/// </summary>
		public double GetCalculatedProcent(DateTime date)
		{
			if (this.calculatedProcents != null && this.calculatedProcents.Count > 0)
			{
				SortedDictionary<DateTime, double>.Enumerator e = this.calculatedProcents.GetEnumerator();
				bool ok = e.MoveNext();

				double retProcent = (date < e.Current.Key) ? this.startProcent : e.Current.Value;
				// ok stops the loop once the last entry has been read, so a date after every step
				// keeps the last percentage.
				while (date >= e.Current.Key && ok)
				{
					retProcent = e.Current.Value;
					ok = e.MoveNext();
				}
				return retProcent;
			}
			return this.startProcent;
		}

		#region private methods



		private void split(string payPlanString)
		{
			// Expected format: "start,value(>days),..."; the first part is the start percentage.
			string[] parts = payPlanString.Split(',');
            this.isValid = double.TryParse(parts[0], NumberStyles.Any, NumberFormatInfo.InvariantInfo, out this.startProcent) && this.startProcent >= 0 && this.startProcent <= 100;


			if (this.isValid && parts.Length > 1)
			{
				string	periodPart;
				double	periodPaymeant;
				string	durationPart;
				int		periodDuration;
				int		i;

				for (i = 1; i < parts.Length && this.isValid; i++)
				{
					periodPart = parts[i];
					int index = periodPart.IndexOf('>');

					// '>' must leave room for a value and the '(' before it, and for a digit and
					// the closing ')' after it.
					this.isValid = (index > 1 && index < periodPart.Length - 2);
					if (this.isValid)
					{
						periodPaymeant = 0; // reinit
						periodDuration = 0; // reinit
						
						// získať údaje pre jednotlive obdobia
						string val = periodPart.Substring(0, index-1);
						// Takes the text up to the character before '>'; for "80(>10)" '>' is at
						// 3, giving "80".
						this.isValid = double.TryParse(val, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out periodPaymeant) && periodPaymeant >= 0 && periodPaymeant <= 100;
						
						// Takes the text after '>' minus its last character, giving "10" for
						// "80(>10)".
						val = periodPart.Substring(index + 1, periodPart.Length - index - 2);
						// The duration must be positive; it is stored plus one so the key names
						// the first paid day, so ">10" becomes day 11.
						this.isValid &= int.TryParse(val, out periodDuration) && periodDuration > 0;

						// A bad step ends parsing, and steps added before it stay in the table.
						if (!this.isValid)
						{
							break;
						}

						// pridať do zoznamu
						this.isValid = this.AddPeriodProcent(periodDuration + 1, periodPaymeant);
					}
				}
			}
		}

		/// <summary>
		/// Writes invariant-culture numbers and subtracts one from each key, so "100,80(&gt;10)"
		/// round-trips through split. The length check is always true because the start percentage
		/// is written first.
		/// </summary>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append(this.startProcent.ToString(NumberFormatInfo.InvariantInfo));

			if (this.periodProcents != null)
			{
				SortedDictionary<int, double>.Enumerator e = this.periodProcents.GetEnumerator();
				while (e.MoveNext())
				{
					if (builder.Length > 0)
					{
						builder.Append(",");
					}
					builder.AppendFormat("{0}(>{1})", e.Current.Value.ToString(NumberFormatInfo.InvariantInfo), e.Current.Key - 1);
				}
			}
			return builder.ToString();
		}

		/// <summary>
		/// virtuálny payment plan podľa aktuálneho vypočítaného percenta
		/// </summary>
		public string GetCalculatedPayPlanName(DateTime date)
		{
			double procent = this.GetCalculatedProcent(date);
			// The ",00" alignment is width zero, so no padding is added and the percentage uses
			// current-culture formatting.
			return string.Format("Absence {0,00}%", procent);
		}

		/// <summary>
		/// virtuálny payment plan podľa aktuálneho vypočítaného percenta
		/// </summary>
		public string GetCalculatedFullPayPlanName(string reasonText, DateTime date)
		{
			double procent = this.GetCalculatedProcent(date);
			return string.Format("Absence_{0} {1,00}%", reasonText, procent);
		}

		/// <summary>
		/// calc. indexTariff is not the biggest (dependant on, so i calculate of procent) so i use calculated one
		/// </summary>
		public double GetCalculatedIndexTariff(DateTime date)
		{
			double procent = this.GetCalculatedProcent(date);
			// Maps the percentage to an offset from full pay: 100 gives 0, 80 gives -0.2, 0 gives
			// -1.
			return (procent - 100) / 100; 
		}

		/// <summary>
		/// calculated payPaln sorted key
		/// </summary>
		public string GetCalculatedSortedKey(DateTime date)
		{
			double indexTariff = this.GetCalculatedIndexTariff(date);
			// The key depends only on the calculated tariff, so dates with equal percentages share
			// a key.
			return RuleDefs.GetSortedKey(PayPeriodTypes.Absence, indexTariff, 0);
		}

		public bool CalculatedProcentIsZero(DateTime date)
		{
			double procent = this.GetCalculatedProcent(date);
			return (procent == 0);
		}

		/// <summary>
		/// Unlike ToString, this uses current-culture numbers and shows each step's stored first
		/// day, not its "(&gt;n)" value.
		/// </summary>
		public string GetExplanatoryText()
		{
			StringBuilder segment = new StringBuilder();

			// first
			string value = this.startProcent.ToString();
			segment.AppendFormat("{0}%", value);

			// an other
			if (this.periodProcents != null)
			{
				SortedDictionary<int, double>.Enumerator e = this.periodProcents.GetEnumerator();
				while (e.MoveNext())
				{
					segment.Append(", ");
					string val = e.Current.Value.ToString();
					string days = e.Current.Key.ToString();
					segment.Append(Resources.GetStringFormat("ProcentsFromDay", days, val));
				}
			}
			segment.Append(".");
			return segment.ToString();
		}

		/// <summary>
		/// Keys are sorted ascending, so the last copied key is the highest step start day;
		/// "100,80(&gt;10),60(&gt;30)" gives 31. Returns 0 when there are no steps.
		/// </summary>
		public int GetMaxPeriodProcentDays()
		{
			if (this.periodProcents != null && this.periodProcents.Count > 0)
			{
				int[] percentDays = new int[this.periodProcents.Keys.Count];
				this.periodProcents.Keys.CopyTo(percentDays, 0);
				return percentDays[percentDays.Length-1];
			}
			return 0;
		}
		#endregion
	}
}
