using System;
using System.Globalization;
using System.Text;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// A payment def specifies tariff and what parameters should be used for this tariff.
	/// Use static TryParse to create an instance.
	/// </summary>
	public class PaymentDef
	{
		private double tariff;
		private bool isPercentage;

		private bool withParams;
		private PaymentDefParamTypes paramType;
		private MatOperators matOperator;
		private double compareValue;

		private string numberPart;
		private string paramPart;

		/// <param name="paymentString">A valid payment definition is e.g.
		/// "-10, +20 ( age = 50 ) ".</param>
		/// <param name="canHaveParams">True if the parameter part of the payment definition
		/// is allowed to be specified, otherwise False if the parameter part is not allowed.</param>
		/// <param name="paymentDef">Will be set/returned</param>
		public static bool TryParse(string paymentString, bool canHaveParams, bool mustHaveParams, out PaymentDef paymentDef)
		{
			paymentString = paymentString.Trim();
			paymentDef = new PaymentDef();

			// try parse to numberPart and paramPart if params are expected
			if(paymentString.EndsWith(")"))
			{
				// IndexOf finds the first '(', and the last character, the ')', is cut off, e.g.
				// "+20 (AGE = 50)" gives "+20" and "AGE = 50".
				int paramStartIndex = paymentString.IndexOf('(');
				if(paramStartIndex > -1)
				{
					paymentDef.paramPart = paymentString.Substring(paramStartIndex+1,
						paymentString.Length - paramStartIndex - 2).Trim();
					
					paymentDef.numberPart = paymentString.Substring(0, paramStartIndex).Trim();
				}
				else
				{
					return false;
				}
			}
			else
			{
				paymentDef.numberPart = paymentString;
			}

			// With canHaveParams false any bracketed part fails; with mustHaveParams true a part
			// without one fails.
			if(paymentDef.paramPart != null && !canHaveParams)
			{
				return false;
			}

			if(paymentDef.paramPart == null)
			{
				if(mustHaveParams)
				{
					return false;
				}
			}

			return tryParseNumberPart(paymentDef.numberPart, ref paymentDef)
				&& tryParseParamPart(paymentDef.paramPart, ref paymentDef);
		}

		private static bool tryParseNumberPart(string numberPart, ref PaymentDef paymentDef)
		{
			if(numberPart != null)
			{
				if(numberPart.EndsWith("%"))
				{
					paymentDef.isPercentage = true;
					numberPart = numberPart.Substring(0, numberPart.Length-1);
				}
				// NumberStyles.Any lets a leading sign through, so "+20" and "-10" both parse.
				return double.TryParse(numberPart, NumberStyles.Any,
					NumberFormatInfo.InvariantInfo, out paymentDef.tariff);
			}
			else
			{
				return false;
			}
		}

		private static bool tryParseParamPart(string paramPart, ref PaymentDef paymentDef)
		{
			if(paramPart != null)
			{
				paymentDef.withParams = true;
				// Parameter names are matched case-sensitively and must come first; REGION is
				// tested before DEP_REGION, which does not start with REGION, so both stay
				// distinct.
				if(paramPart.StartsWith(PaymentDefParamTypes.AGE.ToString()))
				{
					paymentDef.paramType = PaymentDefParamTypes.AGE;
					// TrimStart with an empty array removes white space, so "AGE = 50" leaves "=
					// 50".
					paramPart = paramPart.Substring(PaymentDefParamTypes.AGE.ToString().Length).TrimStart(new char[] {});
				}
				else if(paramPart.StartsWith(PaymentDefParamTypes.REGION.ToString()))
				{
					paymentDef.paramType = PaymentDefParamTypes.REGION;
					paramPart = paramPart.Substring(PaymentDefParamTypes.REGION.ToString().Length).TrimStart(new char[] {});
				}
				else if(paramPart.StartsWith(PaymentDefParamTypes.DEP_REGION.ToString()))
				{
					paymentDef.paramType = PaymentDefParamTypes.DEP_REGION;
					paramPart = paramPart.Substring(PaymentDefParamTypes.DEP_REGION.ToString().Length).TrimStart(new char[] {});
				}
				else
					return false;

				// Compare by
				if(paramPart.StartsWith("="))
				{
					paymentDef.matOperator = MatOperators.Equals;
				}
				else if(paramPart.StartsWith("<"))
				{
					paymentDef.matOperator = MatOperators.Less;
				}
				else if(paramPart.StartsWith(">"))
				{
					paymentDef.matOperator = MatOperators.Greater;
				}
				else
				{
					return false;
				}

				// Remove the compare by and parse the rest as the value to compare against
				paramPart = paramPart.Substring(1).TrimStart(new char[] {});
				return double.TryParse(paramPart, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out paymentDef.compareValue);
			}
			return true;
		}

		public double Tariff
		{
			get { return tariff;}
			set { tariff = value;}
		}

		public bool IsPercentage
		{
			get { return isPercentage;}
			set { isPercentage = value;}
		}

		public bool WithParams
		{
			get { return withParams;}
			set { withParams = value;}
		}

		public PaymentDefParamTypes ParamType
		{
			get { return paramType;}
			set { paramType = value;}
		}

		public MatOperators MatOperator
		{
			get { return matOperator;}
			set { matOperator = value;}
		}

		public double CompareValue
		{
			get { return compareValue;}
			set { compareValue = value;}
		}

		/// <summary>
		/// Part 1 of definition, e.g. "-10" or "+10" or "20%" in... 
		/// "-10, +20 ( age = 50)"
		/// </summary>
		public string NumberPart
		{
			get { return numberPart; }
		}

		/// <summary>
		/// Part 2 of definition, e.g. "age = 50" in...
		/// "-10, +20 ( age = 50)"
		/// </summary>
		public string ParamPart
		{
			get { return paramPart; }
		}

		public override string ToString()
		{
			StringBuilder strBuilder = new StringBuilder();
			strBuilder.Append(tariff.ToString());
			if(isPercentage)
				strBuilder.Append("%");

			if(withParams)
			{
				strBuilder.AppendFormat(" {0} {1}",
					Resources.GetString("If").ToLower(),
					Resources.GetString(paramType.ToString()));

				// The operator is written by casting the MatOperators value to char.
				strBuilder.AppendFormat(" {0} {1}", (char)matOperator, compareValue.ToString());
			}

			return strBuilder.ToString();
		}

		internal bool IsParamValueOK(object value, out double diff)
		{
			diff = -1;
			if(value == null || value == DBNull.Value)
			{
				return false;
			}
 
			// Throws if value is not a boxed Int32.
			int intValue = (int)value;
			// diff is worked out before the test so callers can rank matches by closeness, e.g.
			// value 62 against 60 gives 2.
			diff = Math.Abs(intValue - compareValue);
			if(matOperator == MatOperators.Equals &&	intValue == compareValue)
				return true;
			else if(matOperator == MatOperators.Less && intValue < compareValue)
				return true;
			else if(matOperator == MatOperators.Greater && intValue > compareValue)
				return true;

			return false;
		}
	}
}
