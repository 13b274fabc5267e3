/*
 * Parses and holds a day-count rule such as "20" or "20(AGE > 50)", meaning a number of days
 * optionally tied to a condition on an attribute value. TryParse splits the text into a number
 * part and a bracketed parameter part, then fills in the parameter type, comparison operator and
 * compare value. IsParamValueOK later tests an actual value against that condition, and ToString
 * renders the rule as localized text.
 */
using System;
using System.Globalization;
using System.Text;

namespace JALLEVIO.BRARALIX.Common.Data
{
	public class DayCountDef
	{
		#region private fields
		private int days = 0;
		private bool withParams = false;
		private DayCountDefParamTypes paramType;
		private MatOperators matOperator;
		private double compareValue;
		private string numberPart;
		private string paramPart;
		#endregion

		#region public properties
		public int Days
		{
			set { this.days = value; }
			get { return this.days; }
		}
		public bool WithParams
		{
			set { this.withParams = value; }
			get { return this.withParams; }
		}
		public DayCountDefParamTypes ParamType
		{
			set { this.paramType = value; }
			get { return this.paramType; }
		}
		public MatOperators MatOperator
		{
			set { this.matOperator = value; }
			get { return this.matOperator; }
		}
		public double CompareValue
		{
			set { this.compareValue = value; }
			get { return this.compareValue; }
		}
		public string NumberPart
		{
			get { return this.numberPart; }
		}
		public string ParamPart
		{
			get { return this.paramPart; }
		}
		#endregion

		#region public static methods
		/// <summary>
		/// Example "20(AGE &gt; 50)" gives numberPart "20" and paramPart "AGE &gt; 50", and then
		/// days 20, AGE, Greater and 50. Returns false for a trailing ')' with no '(', for
		/// parameters when canHaveParams is false, or for none when mustHaveParams is true. The
		/// input must not be null because it is trimmed first. dayCountDef is always assigned, so a
		/// partly filled object comes back even on false.
		/// </summary>
		public static bool TryParse(string dayCountRuleString, Boolean canHaveParams, Boolean mustHaveParams, out DayCountDef dayCountDef)
		{
			dayCountRuleString = dayCountRuleString.Trim();
			dayCountDef = new DayCountDef();

			if (dayCountRuleString.EndsWith(")"))
			{
				int idxParam = dayCountRuleString.IndexOf('(');
				if (idxParam > -1)
				{
					// Takes everything between the first '(' and the final ')'.
					dayCountDef.paramPart = dayCountRuleString.Substring(idxParam + 1, dayCountRuleString.Length - idxParam - 2).Trim();
					dayCountDef.numberPart = dayCountRuleString.Substring(0, idxParam).Trim();
				}
				else { return false; }
			}
			else { dayCountDef.numberPart = dayCountRuleString; }

			if (dayCountDef.paramPart != null && ! canHaveParams) { return false; }
			if (dayCountDef.paramPart == null && mustHaveParams) { return false; }

			// The parameter part is only parsed after the number part succeeds.
			return	tryParseNumberPart(dayCountDef.numberPart, ref dayCountDef) &&
					tryParseParamPart(dayCountDef.paramPart, ref dayCountDef);

		}
		/// <summary>
		/// Parses straight into the days field with NumberStyles.Any and the invariant culture; a
		/// null part fails.
		/// </summary>
		private static Boolean tryParseNumberPart(string numberPart, ref DayCountDef dayCountDef)
		{
			return		(numberPart != null
						&&
						System.Int32.TryParse(numberPart, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out dayCountDef.days));
		}
		private static Boolean tryParseParamPart(string paramPart, ref DayCountDef dayCountDef)
		{
			// An empty "()" still gives a non-null empty part, which sets withParams and then
			// fails the type check.
			if (paramPart != null)
			{
				dayCountDef.withParams = true;

				// ParamType
				if (paramPart.StartsWith(DayCountDefParamTypes.AGE.ToString()))
				{
					dayCountDef.paramType = DayCountDefParamTypes.AGE;
					paramPart = paramPart.Substring(DayCountDefParamTypes.AGE.ToString().Length).TrimStart();
				}
				else if (paramPart.StartsWith(DayCountDefParamTypes.EXP.ToString()))
				{
					dayCountDef.paramType = DayCountDefParamTypes.EXP;
					paramPart = paramPart.Substring(DayCountDefParamTypes.EXP.ToString().Length).TrimStart();
				}
                else if (paramPart.StartsWith(DayCountDefParamTypes.CHILD_ILL.ToString()))
                {
                    // Tested before CHILD because text starting with CHILD_ILL also starts with
                    // CHILD and would otherwise be classed as CHILD.
                    dayCountDef.paramType = DayCountDefParamTypes.CHILD_ILL;
                    paramPart = paramPart.Substring(DayCountDefParamTypes.CHILD_ILL.ToString().Length).TrimStart();
                }
                else if (paramPart.StartsWith(DayCountDefParamTypes.CHILD.ToString()))
                {
                    dayCountDef.paramType = DayCountDefParamTypes.CHILD;
                    paramPart = paramPart.Substring(DayCountDefParamTypes.CHILD.ToString().Length).TrimStart();
                }
				else { return false; }

				// MatOperator
				if (paramPart.StartsWith("="))
				{ dayCountDef.matOperator = MatOperators.Equals; }
				else if (paramPart.StartsWith("<"))
				{ dayCountDef.matOperator = MatOperators.Less; }
				else if (paramPart.StartsWith(">"))
				{ dayCountDef.matOperator = MatOperators.Greater; }
				else { return false; }
				// Drops one operator character only, so "<=50" leaves "=50", which then fails to
				// parse as a number.
				paramPart = paramPart.Substring(1).TrimStart();

				// CompareValue
				return System.Double.TryParse(paramPart, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out dayCountDef.compareValue);
			}
			// Without a parameter part the rule is valid and withParams stays false.
			return true;
		}
		#endregion

		#region public methods
		/// <summary>
		/// Produces the day count with the localized short "days" word and, for conditional rules,
		/// the localized "if", the parameter name, the operator and the value.
		/// </summary>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();

			builder.AppendFormat("{0} {1}", this.days, Resources.GetString("DaysShort"));

			if (this.withParams)
			{
				builder.AppendFormat(
					" {0} {1}",
					Resources.GetString("If").ToLower(),
					Resources.GetString(this.paramType.ToString())
					);
				// The operator is printed as the character whose code equals its enum value.
				builder.AppendFormat(
					" {0} {1}",
					(char)this.matOperator,
					this.compareValue.ToString()
					);
			}
			return builder.ToString();
		}

		/// <summary>
		/// value must be DBNull or a boxed int, and DBNull returns false with diff -1. Otherwise
		/// diff is the distance to compareValue and is set even when the test fails. Example: value
		/// 45, compare 50 and Less give true with diff 5.
		/// </summary>
		public Boolean IsParamValueOK(object value, out double diff)
		{
			diff = -1;
			if (value == System.DBNull.Value) { return false; }

			int intValue = (int)value;
			diff = Math.Abs(intValue - this.compareValue);
			if (this.matOperator == MatOperators.Equals && intValue == this.compareValue) { return true; }
			if (this.matOperator == MatOperators.Less && intValue < this.compareValue) { return true; }
			if (this.matOperator == MatOperators.Greater && intValue > this.compareValue) { return true; }

			return false;

		}
		#endregion
	}
}
