/*
 * Gathers an employee's salary settings at one date into a value type. The constructor reads
 * columns from a salary DataRow, resolves the rule set edition that applies on the given date, and
 * precomputes two key sets of week-day and special-day rule definitions that HasWeekDayRule and
 * HasSpecialDayRule look up. The flex rule methods find the flex edition for a date through
 * findFlexEditionRow and hand the decision to FlexRuleSetEditions. Throughout, -1 marks a missing
 * set or edition. GetEmptySalInfo builds the placeholder instance; a plain new SalaryInfo() leaves
 * the ids at 0 and the two tables null.
 */
using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// This struct is simply a virtual bundling together of all the various 
	/// salary information defined for an employee at a given time
	/// </summary>
	public struct SalaryInfo
	{
		private bool isEmpty;
		private bool isHourlyPay;
		private bool isFixedPay;
		private bool payExtra;
		private bool payBonus;
		private decimal extraPayHourlySats;
		/// <summary>
		/// -1 here and in the other id fields below means no set or edition is assigned.
		/// </summary>
		private int ruleSetID;
		private int ruleSetEditionID;
		private int extraPaySetID;
		private int flexRuleSetID;
		private decimal normalHourlySal;
		private decimal normalMonthlySal;
		/// <summary>
		/// This is null on the empty instance, which makes HasShiftRulePay return false.
		/// </summary>
		private DataRow salaryRow;
		private DataRow ruleSetEdition;
		private RuleSetEditions ruleSetEditions;
		private RuleDefs ruleDefs;
		private Hashtable specialDayRuleRows;	// rule defs that contains the string key "<date>_<datePayPeriodType>" (date as yyyy-MM-dd)
		private Hashtable weekDayRuleRows;			// rule defs that contains the string key "<weekDay>_<datePayPeriodType>". E.g. "1_InContrac" (sunday) 
		private FlexRuleSetEditions flexRuleSetEditions;
		private SalaryShiftRoles salaryShiftRoles;
		private FlexRuleAddToTBValues addToTBValue;

		public bool IsEmpty	{		
			get { return this.isEmpty; }
			set { isEmpty = value; }
		}
		public bool IsHourlyPay	{		
			get { return this.isHourlyPay; }
			set { isHourlyPay = value; }
		}		
		public bool IsMonthlyPay {
			get { return !this.isHourlyPay; }
		}
		public bool IsFixedPay {		
			get { return this.isFixedPay; }
			set { isFixedPay = value; }
		}		
		public bool PayExtra {		
			get { return this.payExtra; }
			set { payExtra = value; }
		}		
		public bool PayBonus {
			get { return payBonus; }
			set { payBonus = value; }
		}
		public decimal ExtraPayHourlySats {
			get { return extraPayHourlySats; }
			set { extraPayHourlySats = value; }
		}
		public int RuleSetID {		
			get { return this.ruleSetID; }
			set { ruleSetID = value; }
		}		
		public int ExtraPaySetID {		
			get { return this.extraPaySetID; }
			set { extraPaySetID = value; }
		}		
		public int FlexRuleSetID {		
			get { return this.flexRuleSetID; }
			set { flexRuleSetID = value; }
		}		
		public decimal NormalHourlySal	{		
			get { return this.normalHourlySal; }
			set { normalHourlySal = value; }
		}		
		public decimal NormalMonthlySal {		
			get { return this.normalMonthlySal; }
			set { normalMonthlySal = value; }
		}

		/// <summary>
		/// Returns an empty array instead of null when there is no edition or no RuleDefs, so
		/// callers can loop over the result without a null check.
		/// </summary>
		private static DataRow[] getRuleDefRows(RuleDefs ruleDefs, int ruleSetEditionID)
		{
			if (ruleSetEditionID != -1 &&
				ruleDefs != null)
			{
				return ruleDefs.GetEditionRows(ruleSetEditionID);
			}
			else
			{
				return new DataRow[0];
			}
		}

		public DataRow[] GetRuleDefRows()
		{
			return SalaryInfo.getRuleDefRows(this.ruleDefs, this.ruleSetEditionID);		
		}

		/// <summary>
		/// Same guard as getRuleDefRows, but narrows the rows by the period type's enum name.
		/// </summary>
		public DataRow[] GetRuleDefRows(PayPeriodTypes periodType)
		{
			if (ruleSetEditionID != -1 &&
				ruleDefs != null)
			{
				return ruleDefs.GetEditionRows(ruleSetEditionID, periodType.ToString());
			}
			else
			{
				return new DataRow[0];
			}
		}

		/// <summary>
		/// editionDate picks which rule set edition applies. ruleSetEditions is only used when the
		/// row has a rule set id, so it may be null only for rows without one.
		/// </summary>
		public SalaryInfo(DataRow salaryRow, DateTime editionDate, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, SalaryShiftRoles salaryShiftRoles, FlexRuleAddToTBValues addToTBValue)
		{
			this.salaryRow = salaryRow;
			this.ruleSetEditions = ruleSetEditions;
			this.ruleDefs = ruleDefs;
			this.flexRuleSetEditions = flexRuleSetEditions;
			this.salaryShiftRoles = salaryShiftRoles;
			this.addToTBValue = addToTBValue;

			this.isHourlyPay = DataHelper.ToBool(salaryRow["IS_HOURLY_PAY"], false);
			// Hourly pay falls back to false and fixed pay to true, so a row with no values counts
			// as fixed monthly pay.
			this.isFixedPay = DataHelper.ToBool(salaryRow["IS_FIXED_PAY"], true);
			this.isEmpty = false;
			// Extra pay applies to hourly or non-fixed pay; e.g. hourly=false and fixed=true gives
			// payExtra=false.
			this.payExtra = this.isHourlyPay || !this.isFixedPay;

			this.payBonus = DataHelper.ToBool(salaryRow["PAY_BONUS"], false);

			// The DBNull test comes first so the int cast never runs on a null cell.
			if (salaryRow["RULE_SET_ID"] is DBNull ||
				 (int)salaryRow["RULE_SET_ID"] == -1)
			{
				this.ruleSetID = -1;
			}
			else this.ruleSetID = (int)salaryRow["RULE_SET_ID"];
			
			if (this.ruleSetID != -1)
			{
				this.ruleSetEdition = ruleSetEditions.GetEdition(this.ruleSetID, editionDate);
			}
			else 
				this.ruleSetEdition = null;

			// GetEdition may find no edition for the date; the edition id then stays -1, and both
			// rule tables below end up empty.
			if (this.ruleSetEdition != null)
			{
				this.ruleSetEditionID = (int)ruleSetEdition["EDITION_ID"];
			}
			else
			{
				this.ruleSetEditionID = -1;
			}

			DataRow[] editionRuleDefRows = SalaryInfo.getRuleDefRows(ruleDefs, ruleSetEditionID);
			specialDayRuleRows = SalaryInfo.findSpecialDayRuleRows(editionRuleDefRows);
			weekDayRuleRows = SalaryInfo.findWeekDayRuleRows(editionRuleDefRows);

			// Unlike the other two set ids, only DBNull is mapped here; a stored -1 carries
			// through unchanged.
			if (salaryRow["EXTRA_PAY_SET_ID"] is DBNull)
			{
				this.extraPaySetID = -1;
			}
			else this.extraPaySetID = (int)salaryRow["EXTRA_PAY_SET_ID"];

			if (salaryRow["FLEX_RULE_SET_ID"] is DBNull ||
				(int)salaryRow["FLEX_RULE_SET_ID"] == -1)
			{
				this.flexRuleSetID = -1;
			}
			else this.flexRuleSetID = (int)salaryRow["FLEX_RULE_SET_ID"];

			this.normalHourlySal = DataHelper.ToDecimal(salaryRow["HOURLY_PAY"], 0);
			this.normalMonthlySal = DataHelper.ToDecimal(salaryRow["MONTHLY_PAY"], 0);
			
			// Extra pay starts at the normal hourly rate; callers can change it through
			// ExtraPayHourlySats.
			this.extraPayHourlySats = this.normalHourlySal;
		}

		/// <summary>
		/// Only the keys matter; every value stored is null.
		/// </summary>
		private static Hashtable findWeekDayRuleRows(DataRow[] ruleDefRows)
		{
			Hashtable weekDayRows = new Hashtable();

			IList<PeriodDef> periodDefs;
			PayPeriodTypes periodType;
			int weekDay;
			string weekDayKey;
			char weekDayChar;
			foreach (DataRow ruleDefRow in ruleDefRows)
			{
				if (RuleDefs.GetPeriodDefs(ruleDefRow, out periodDefs))
				{
					periodType = RuleDefs.GetPayPeriodType(ruleDefRow);
					foreach (PeriodDef periodDef in periodDefs)
					{
						// The period code is read as one character, and only the digits '1' to '5'
						// are kept; for example, code '3' with period type T gives the key "3_T",
						// and duplicates are skipped.
						weekDayChar = (char)periodDef.Code;
						if (Int32.TryParse(weekDayChar.ToString(), out weekDay) &&
							weekDay >= 1 && weekDay <= 5)
						{	// add to table
							weekDayKey = String.Format("{0}_{1}", weekDay, periodType);
							if (!weekDayRows.Contains(weekDayKey))
							{
								weekDayRows.Add(weekDayKey, null);
							}
						}
					}					
				}
			}

			return weekDayRows;
		}

		private static Hashtable findSpecialDayRuleRows(DataRow[] ruleDefRows)
		{
			Hashtable specialDayRows = new Hashtable();

			DateTime specialDate;
			PayPeriodTypes periodType;
			string dateKey;
			foreach (DataRow ruleDefRow in ruleDefRows)
			{
				// Rows without a usable SPECIAL_DAY_DATE come back as DateTime.MinValue and are
				// ignored.
				specialDate = DataHelper.ToDateTime(ruleDefRow["SPECIAL_DAY_DATE"], DateTime.MinValue);
				if (specialDate != DateTime.MinValue)
				{					
					// get period type and add to table
					periodType = RuleDefs.GetPayPeriodType(ruleDefRow);

					// Any time of day is dropped, so the key is "2024-12-24_T" whatever the time,
					// matching the format HasSpecialDayRule builds.
					dateKey = String.Format("{0}_{1}", specialDate.ToString("yyyy-MM-dd"), 
						periodType);

					if (!specialDayRows.Contains(dateKey))
					{
						specialDayRows.Add(dateKey, null);
					}
				}
			}

			return specialDayRows;
		}

		public double GetApproxDayPay(DateTime date)
		{
			// Only the monthly salary is used, converted to double, even for hourly employees.
			return CommonFunctions.CalculateAproxDayPay(date, (double)this.NormalMonthlySal);
		}

		public static SalaryInfo GetEmptySalInfo()
		{
			SalaryInfo salInfo = new SalaryInfo();

			salInfo.IsEmpty = true;
			salInfo.salaryRow = null;
			salInfo.ruleSetEdition = null;
			salInfo.ruleSetEditions = null;
			salInfo.ruleDefs = null;
			
			// Hourly and not fixed gives payExtra=true. All ids are -1 and both tables are empty,
			// so every rule lookup answers false or returns empty.
			salInfo.isHourlyPay = true;
			salInfo.isFixedPay = false;
			salInfo.payExtra = salInfo.isHourlyPay || !salInfo.isFixedPay;
			salInfo.payBonus = false;

			salInfo.ruleSetEditionID = -1;
			salInfo.ruleSetID = -1;
			salInfo.extraPaySetID = -1;
			salInfo.flexRuleSetID = -1;
			salInfo.normalHourlySal = 0;
			salInfo.normalMonthlySal = 0;
			salInfo.extraPayHourlySats = 0;
			salInfo.specialDayRuleRows = new Hashtable();
			salInfo.weekDayRuleRows = new Hashtable();						

			return salInfo;
		}

		public Hashtable GetWeekDayRuleTable()
		{
			// Returns the internal table itself, so changes made by a caller show up in
			// HasWeekDayRule.
			return this.weekDayRuleRows;
		}

		public bool HasWeekDayRule(DateTime date, PayPeriodTypes type)
		{
			// The key has to match the "<weekDay>_<type>" format built in findWeekDayRuleRows.
			string weekDayKey = String.Format("{0}_{1}", CommonFunctions.GetDayOfWeekInt(date), type);
			return this.weekDayRuleRows.ContainsKey(weekDayKey);
		}

		public bool HasSpecialDayRule(DateTime date, PayPeriodTypes type)
		{
			string dateKey = String.Format("{0}_{1}", date.ToString("yyyy-MM-dd"), type);
			return this.specialDayRuleRows.ContainsKey(dateKey);
		}

		public bool HasShiftRulePay(string shiftRoleTimeStringMark, out string shiftRolePay)
		{
			DataRow shiftPayRow = null;
			// Looks up the pay by the salary row's ID together with the shift role mark; PAYMENT
			// is read as a string.
			if (this.salaryShiftRoles != null &&
				this.salaryRow != null &&
				this.salaryShiftRoles.FindRow((int)this.salaryRow["ID"],						
						shiftRoleTimeStringMark, out shiftPayRow))
			{
				shiftRolePay = (string)shiftPayRow["PAYMENT"];
				return true;
			}
			else
			{
				shiftRolePay = null;
				return false;
			}
		}

		public bool AdjustTimeAccFlexRule(string plannedTimeString, string timeString, DateTime date, out string adjustedTimeString, out TimeSpan timeOverFlexTime)
		{
			return SalaryInfo.AdjustTimeAccFlexRule(this.flexRuleSetID, plannedTimeString, 
				timeString, date, this.flexRuleSetEditions, out adjustedTimeString, out timeOverFlexTime);
		}

		/// <summary>
		/// On any early exit the outputs stay as the unchanged input string and a zero overtime,
		/// and the method returns false: no flex set, an empty time string, zero total length, no
		/// edition for the date, or no adjustment made by the edition rules.
		/// </summary>
		public static bool AdjustTimeAccFlexRule(int flexRuleSetID, string plannedTimeString, 
			string timeString, DateTime date, FlexRuleSetEditions flexRuleSetEditions, 
			out string adjustedTimeString, out TimeSpan timeOverFlexTime)
		{
			adjustedTimeString = timeString;
			timeOverFlexTime = TimeSpan.Zero;

			if (flexRuleSetID != -1 &&
				timeString != null && timeString.Length > 0)
			{
				TimeStringCol timeStrings = new TimeStringCol(timeString);

				if (timeStrings.Length > TimeSpan.Zero)
				{	// get the row with rule defintions
					DataRow flexRuleSetEditionRow;
					if (SalaryInfo.findFlexEditionRow(flexRuleSetID, date, 
						flexRuleSetEditions, out flexRuleSetEditionRow))
					{		// adjust acc to flex rules								
						// timeStrings is changed in place through ref and then turned back into
						// text.
						if (FlexRuleSetEditions.AdjustTimeAccFlexRule(
							plannedTimeString, ref timeStrings, flexRuleSetEditionRow, out timeOverFlexTime))
						{
							adjustedTimeString = timeStrings.ToString();
							return true;
						}
					}
				}
			}

			return false;
		}

		public bool ShouldUseTimebank(DateTime date)
		{
			return ShouldUseTimebank(this.flexRuleSetID, date, this.flexRuleSetEditions);
		}

		/// <summary>
		/// With no flex set, or no edition on the date, the timebank is used by default.
		/// </summary>
		public static bool ShouldUseTimebank(int flexRuleSetID, DateTime date, FlexRuleSetEditions flexRuleSetEditions)
		{
			DataRow flexRuleSetEditionRow;
			if (SalaryInfo.findFlexEditionRow(flexRuleSetID, date, flexRuleSetEditions,
																out flexRuleSetEditionRow))
			// get fixed rules from edition
			{
				return FlexRuleSetEditions.ShouldUseTimebank(flexRuleSetEditionRow);
			}

			return true;
		}


		public bool ShouldUseMoreTime(DateTime date)
		{
			DataRow moreTimeRuleRow;
			return ShouldUseMoreTime(date,out moreTimeRuleRow);
		}

		/// <summary>
		/// The first MoreTime rule definition decides; the date does not narrow the choice here.
		/// </summary>
		public bool ShouldUseMoreTime(DateTime date, out DataRow moreTimeRuleRow)
		{
			DataRow[] rows = this.GetRuleDefRows(PayPeriodTypes.MoreTime);
			moreTimeRuleRow=null;
			if (rows != null && rows.Length > 0)
			{
				moreTimeRuleRow = rows[0];
			}
			return (moreTimeRuleRow!=null);
		}

		public bool ShouldValidateMoreTime(DateTime date,out double maxHours, out int validationMonths)
		{
			maxHours = 0;
			validationMonths=0;
			DataRow moreTimeRuleRow;
			if(ShouldUseMoreTime(date,out moreTimeRuleRow))
			{				
				string area = DataHelper.ToString(moreTimeRuleRow["AREA"]);
				if(area!=null)
				{
					// AREA holds "maxHours,months" in invariant format, e.g. "40.5, 3" gives
					// maxHours 40.5 and validationMonths 3. It needs at least two comma-separated
					// parts, or the parsing below throws.
					string[] values = area.Split(new char[]{','});
					maxHours=Double.Parse(values[0],System.Globalization.NumberFormatInfo.InvariantInfo);
					validationMonths = Int32.Parse(values[1].Trim(), System.Globalization.NumberFormatInfo.InvariantInfo);
					return true;
				}//if			
			}
			return false;
		}//ShouldValidateMoreTime


		private static bool findFlexEditionRow(int flexRuleSetID, DateTime date, 
			FlexRuleSetEditions flexRuleSetEditions, out DataRow editionRow)
		{			
			if (flexRuleSetID != -1)
			{
				// The date is passed as both ends of the range, and the first row returned is
				// taken as the edition.
				DataRow[] editions = flexRuleSetEditions.GetSetRows(flexRuleSetID, 
					date, date);
				if (editions != null && editions.Length > 0)
				{
					editionRow = editions[0];
					return true;
				}
			}

			editionRow = null;
			return false;
		}

		public FlexRuleAddToTBValues GetAddToTimebankValue(DateTime date)
		{
			// A value passed to the constructor overrides the edition unless it is Undefined.
			// Without an edition, the result is None.
			if (this.addToTBValue != FlexRuleAddToTBValues.Undefined)
			{
				return this.addToTBValue;
			}
			else
			{
				DataRow flexRuleSetEditionRow;
				if (SalaryInfo.findFlexEditionRow(this.flexRuleSetID, date, this.flexRuleSetEditions,
					out flexRuleSetEditionRow))
				// get fixed rules from edition
				{
					return FlexRuleSetEditions.GetAddToTimebankValue(flexRuleSetEditionRow);
				}
			}

			return FlexRuleAddToTBValues.None;
		}
	}
}
