using System;
using System.Xml.Serialization;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Holds information about a Time Period as Def.
	/// Used for example:
	/// PayTariffRule:FulfillTimePeriod and PayTariffRule:FailTimePeriod.
	/// Or:
	/// TimeStringTariff	when defining procentage and fixed Tariffs per time in a TimeString and a certain TimePeriod.
	/// OvertimeRule		same as TimeStringTariff
	/// 
	/// Period syntax:
	/// ==============
	/// [Code]([defStart]-[defEnd])
	/// OT(11-13.5)
	/// OT
	/// or with saturday, sunday, etc:
	/// SAT(11-13.5)
	/// SAT
	/// 
	/// Different PayTime types:
	/// OT(11-13.5)		The whole period is from 11-13.5, not relative to planned time.
	/// OT(>11.5)		The period starts at 11.5, not relative to planned time.
	/// OT(<13.5)		The period ends at 13.5, not relative to planned time.
	/// OT(-30)			The period is relative to the planned start time.
	/// OT(+30)			The period is relative to the planned end time.
	/// OT				The whole day.
	/// 
	/// </summary>
	public class PeriodDef
	{
		/// <summary>
		/// Set only by TryParse when the code string parses to SpecialDay; otherwise it stays at
		/// default(DateTime), which Translate still receives.
		/// </summary>
		private PeriodCodes code;
		private DateTime specialDayDate;
		private TimeSpan start;
		private TimeSpan end;
		private string paramString;
		private PayTimeTypes payTimeType;

		/// <summary>
		/// A null periodString throws from Trim. On every false return periodDef is a fresh
		/// instance whose Code is None unless the code-parsing step was reached, so callers must
		/// test the return value and not the Code alone.
		/// </summary>
		public static bool TryParse(string periodString, DateTime specialDayDate, out PeriodDef periodDef)
		{
			// This method tries to parse the periodString to populate the periodDef.
			// The method return true if it was parsed OK, else false.
			// If it fails for some reason, periodDef will still not be set to null, 
			// but code will be set to PeriodCodes.None.

			periodString = periodString.Trim();			
			// Only the first '(' and first ')' are used; text after the first ')' is ignored.
			int startIndex = periodString.IndexOf('(');
			int endIndex = periodString.IndexOf(')');
			string periodCodeString;
			periodDef = new PeriodDef();			

			// First check period time definition start and end.
			if(startIndex >= 0 && endIndex >= 0)
			{
				// ParamString is assigned only when both brackets exist in the right order, so a
				// bare "OT" leaves it null.
				if(endIndex > startIndex)
				{
					string periodDefString = periodString.Substring(startIndex+1, endIndex-startIndex-1);
					periodDef.ParamString = periodDefString;
					// Also, get the period code string.
					periodCodeString = periodString.Substring(0, startIndex).Trim();
					// Because empty entries are removed, "-30" splits into one part and falls
					// through to the relative branch, and "11-" also yields one part and fails
					// every prefix test.
					string[] periodDefStrings = periodDefString.Split(new char[] { '-' }, StringSplitOptions.RemoveEmptyEntries);
					TimeSpan tempStart;
					TimeSpan tempEnd;
					// More than two parts, as in "11-12-13", fails every prefix test and returns
					// false.
					if(periodDefStrings.Length == 2)
					{
						// Here we have both a start and end time def.
						if(CommonFunctions.TimeSpanTryParse(periodDefStrings[0], out tempStart)
							&& CommonFunctions.TimeSpanTryParse(periodDefStrings[1], out tempEnd)
							&& tempStart < tempEnd)
						{
							// It was parsed o.k. and the start time was before the end time so it's ok.
							periodDef.Start = tempStart;
							// Equal or reversed bounds, as in "13-11", are rejected so a fixed
							// period is never empty or inverted.
							periodDef.End = tempEnd;
							periodDef.PayTimeType = PayTimeTypes.Fixed;
						}
						else
						{
							return false;
						}
					} 
					else if(periodDefString.StartsWith(">"))
					{
						// OT(>18.30) is all time after 18.30.
						if(CommonFunctions.TimeSpanTryParse(periodDefString.Substring(1), out tempStart))
						{
							periodDef.Start = tempStart;
							// TimeSpan.MaxValue marks an open end; ToString relies on this exact
							// sentinel to choose its wording.
							periodDef.End = TimeSpan.MaxValue;
							periodDef.PayTimeType = PayTimeTypes.Fixed;
						}
						else
						{
							return false;
						}
					}
					else if(periodDefString.StartsWith("<"))
					{
						// OT(<18.30) is all time before 18.30.
						if(CommonFunctions.TimeSpanTryParse(periodDefString.Substring(1), out tempEnd))
						{
							periodDef.End = tempEnd;
							// TimeSpan.Zero marks an open start, matching the sentinel ToString
							// tests for.
							periodDef.Start = TimeSpan.Zero;
							periodDef.PayTimeType = PayTimeTypes.Fixed;
						}
						else
						{
							return false;
						}
					}
					else if (periodDefString.StartsWith("-"))
					{
						// OT(-30) is with relative planned time from the planned start time.
						if(CommonFunctions.TimeSpanTryParse(periodDefString.Substring(1), out tempStart))
						{
							periodDef.Start = tempStart;
							// For a relative period the number is kept in Start and End is left at
							// MaxValue, so ToString detects this form by Start being above zero.
							periodDef.End = TimeSpan.MaxValue;
							periodDef.PayTimeType = PayTimeTypes.Relative;
						}
						else
						{
							return false;
						}
					}
					else if (periodDefString.StartsWith("+"))
					{
						// OT(+30) is with relative planned time from the planned end time.
						if(CommonFunctions.TimeSpanTryParse(periodDefString.Substring(1), out tempEnd))
						{
							// MinValue in Start means "measured from planned end"; ToString's
							// relative branch uses Start > Zero, so a "-0" period is shown as
							// after work.
							periodDef.Start = TimeSpan.MinValue;
							periodDef.End = tempEnd;
							periodDef.PayTimeType = PayTimeTypes.Relative;
						}
						else
						{
							return false;
						}
					}
					else
					{
						// Not a "bad" definition but empty, example: "OT()".
						return false;
					}
				}
				else
				{
					// Not a "bad" definition but empty, example: "OT)(".
					return false;
				}
			}
			else
			{
				// No brackets means the whole day, from Zero to MaxValue.
				periodCodeString = periodString;
				periodDef.Start = TimeSpan.Zero;
				periodDef.End = TimeSpan.MaxValue;
				periodDef.PayTimeType = PayTimeTypes.Fixed;
			}
			
			// If we coudln't attach a PeriodDef object to the method parameter periodDef, 
			// create a new one (we can still track it was not parsed correctly by seeing the 
			// PeriodCode = None.
			if(periodDef == null)
			{
				// periodDef is always assigned above, so this branch is never taken.
				periodDef = new PeriodDef();
			}
		
			// Next, check the period code definition.
			try
			{
				// The code is matched case-insensitively by upper-casing first; an unknown code
				// yields None and a false result while the times stay filled in.
				periodDef.Code = (PeriodCodes)DataHelper.ToEnum(periodCodeString.ToUpper(), typeof(PeriodCodes), PeriodCodes.None);
				if(periodDef.Code == PeriodCodes.SpecialDay)
				{
					// In case this period is a special day period, update the SpecDayDate property as well.
					periodDef.SpecialDayDate = specialDayDate;
				}
				// If the Period code was parsed to PeriodCodes.None, this method should return false, else true.
				return periodDef.Code != PeriodCodes.None;
			}
			catch
			{
				// For some reason DataHelper.ToEnum might have thrown an exception. In that case we don't 
				// know for sure the code is wrong, so don't throw an exception, but indicate that the code
				// was wrong by setting it to None.
				periodDef.Code = PeriodCodes.None;
				// Any exception from the enum conversion is treated as an unknown code, not passed
				// on.
				return false;
			}
		}

		public PeriodCodes Code
		{
			get
			{
				return code;
			}
			set
			{
				code = value;
			}
		}

		public DateTime SpecialDayDate
		{
			get
			{
				return specialDayDate;
			}
			set
			{
				specialDayDate = value;
			}
		}

		public TimeSpan Start
		{
			get
			{
				return start;
			}
			set
			{
				start = value;
			}
		}

		public TimeSpan End
		{
			get
			{
				return end;
			}
			set
			{
				end = value;
			}
		}

		public string ParamString
		{
			get
			{
				return paramString;
			}
			set
			{
				paramString = value;
			}
		}

		public PayTimeTypes PayTimeType
		{
			get
			{
				return payTimeType;
			}
			set
			{
				payTimeType = value;
			}
		}

		public string GetTranslatedCodeString()
		{
			return CommonFunctions.Translate(code, specialDayDate);
		}

		public override string ToString()
		{
			if(payTimeType == PayTimeTypes.Fixed)
			{
				// Each bound is compared with its sentinel, so a parsed "OT(0-18)" prints as "to
				// 18" and "OT(>0)" as whole day.
				if(start != TimeSpan.Zero && end != TimeSpan.MaxValue)
				{
					return Resources.GetStringFormat(@"PeriodFromTo", CommonFunctions.Translate(code, specialDayDate) 
						, CommonFunctions.BuildHoursMinsString(start), CommonFunctions.BuildHoursMinsString(end));
				} 
				else if (start != TimeSpan.Zero)
				{
					return Resources.GetStringFormat(@"PeriodFrom", CommonFunctions.Translate(code, specialDayDate) 
						, CommonFunctions.BuildHoursMinsString(start));
				}
				else if (end != TimeSpan.MaxValue)
				{
					return Resources.GetStringFormat(@"PeriodTo", CommonFunctions.Translate(code, specialDayDate) 
						, CommonFunctions.BuildHoursMinsString(end));
				}
				else
				{
					return Resources.GetStringFormat(@"PeriodWholeDay", CommonFunctions.Translate(code, specialDayDate));				
				}
			}
			else
			{
				// RELATIVE TIME
				if(start > TimeSpan.Zero)
				{
					return Resources.GetStringFormat(@"PeriodBeforeWork", CommonFunctions.Translate(code, specialDayDate) 
						, CommonFunctions.BuildHoursMinsString(start));
				}
				else
				{
					return Resources.GetStringFormat(@"PeriodAfterWork", CommonFunctions.Translate(code, specialDayDate) 
						, CommonFunctions.BuildHoursMinsString(end));				
				}
			}
		}
	}
}
