using System;
using System.Globalization;
using System.Xml.Serialization;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Holds information about a Tariff as Def.
	/// This is how a tariff could look like: +1.55% or 2.0 
	/// Used in PayTariffRule:FulfillTariff and PayTariffRule:FailTariff.
	/// </summary>
	public class TariffDef
	{
		/// <summary>
		/// Both default to true, so a new TariffDef that is never parsed counts as a percentage and
		/// as an other sum.
		/// </summary>
		private bool isProcentage = true;
		private bool isOtherSum = true;
		private double startHour;
		private double tariff;

		/// <summary>
		/// A null tariffString throws from Trim. On false, tariffDef holds whatever fields were set
		/// before the failure, so it must not be used.
		/// </summary>
		public static bool TryParse(string tariffString, bool onlyProcentage, out TariffDef tariffDef)
		{
			// This method tries to parse the tariffString to populate the tariffDef.
			// The method return true if it was parsed OK, else false.
			// If it fails for some reason, tariffDef will still not be set to null.

			tariffString = tariffString.Trim();			
			int startIndex = tariffString.IndexOf('(');
			int endIndex = tariffString.IndexOf(')');
			string tariffStr;
			tariffDef = new TariffDef();			
			
			// First check the start hour definition.
			if(startIndex >= 0 && endIndex >= 0)
			{
				if(endIndex > startIndex)
				{
					string startHourStr = tariffString.Substring(startIndex+1, endIndex-startIndex-1);
					// Also, get the tariff string.
					tariffStr = tariffString.Substring(0, startIndex).Trim();
					// The bracket accepts only the ">hour" form, as in "50%(>13)"; anything else
					// inside the brackets fails.
					if (startHourStr.StartsWith(">")) 
					{
						// Ex: 50%(>13) is 50% from hour 13.
						startHourStr = startHourStr.Substring(1);
						// Replace comma with dot.
						startHourStr = startHourStr.Replace(',', '.');
						double startHour;
						if(double.TryParse(startHourStr, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out startHour))
						{
							tariffDef.StartHour = startHour;
						}
						else
						{
							return false;
						}
					}
					else
					{
						return false;
					}
				}
				else
				{
					// Not a "bad" definition but empty, example: "50%)(".
					return false;
				}
			}		
			else
			{
				tariffStr = tariffString;
			}

			// Check if it's ending with "%".
			tariffDef.IsProcentage = tariffStr.EndsWith("%");

			// The percent check runs before any sign or number parsing, so with onlyProcentage a
			// fixed tariff fails even if its number is valid.
			if(onlyProcentage && !tariffDef.IsProcentage)
			{
				// Only procentage tariffs are allowed.
				return false;
			}

			// Remove "%" from the tariff string.
			if(tariffDef.IsProcentage)
			{
				tariffStr = tariffStr.Substring(0, tariffStr.Length - 1);
			}
			
			// Order matters: the trailing "%" is stripped before the leading "+" is checked, so
			// "+1.55%" yields 1.55 as a percentage that is not an other sum.
			if(tariffStr.StartsWith("+"))
			{
				// Remove "+" from the tariff string.
				tariffStr = tariffStr.Substring(1);
				// A "+" means it is not an other sum.
				tariffDef.IsOtherSum = false;
			}
			else
			{
				tariffDef.IsOtherSum = true;
			}

			// Replace all comma's with dots.
			tariffStr = tariffStr.Replace(',', '.');

			// Now, is the number allright (double)?
			double tariff;
			// NumberStyles.Any also accepts signs, currency symbols and thousands separators; a
			// second "+", as in "++5", is still consumed here.
			if(double.TryParse(tariffStr, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out tariff))
			{
				// Assign it to the def.
				tariffDef.Tariff = tariff;
			}
			else
			{
				return false;
			}

			// Everything is ok.
			return true;
		}

		public double StartHour
		{
			get
			{
				return startHour;
			}
			set
			{
				startHour = value;
			}
		}

		public bool IsProcentage
		{
			get
			{
				return isProcentage;
			}
			set
			{
				isProcentage = value;
			}
		}

		public bool IsOtherSum
		{
			get
			{
				return isOtherSum;
			}
			set
			{
				isOtherSum = value;
			}
		}

		public double Tariff
		{
			get
			{
				return tariff;
			}
			set
			{
				tariff = value;
			}
		}

		public override string ToString()
		{
			string result  = string.Format("{0}{1}{2}"
				, !isOtherSum ? "+" : string.Empty
				, tariff.ToString(NumberFormatInfo.InvariantInfo)
				, isProcentage ? "%" : string.Empty);
			// A start hour of 0 or less is not written, so "5(>0)" round-trips as "5".
			if(startHour > 0)
			{
				return string.Format("{0}(>{1})", result, startHour.ToString(NumberFormatInfo.InvariantInfo));
			}
			else
			{
				return result;
			}
		}

		public string GetDescription()
		{
			// Formats with the current culture, unlike ToString, so this text is for display and
			// is not meant to be parsed back.
			string temp  = string.Format("{0}{1}{2}"
				, !isOtherSum ? "+" : string.Empty
				, tariff
				, isProcentage ? "%" : string.Empty);

			if(startHour > 0)
			{ // from 11.00
				return Resources.GetStringFormat("TariffFromHour", temp, startHour);
			}
			else
			{
				return temp;
			}
		}
		
		public string GetTariffString()
		{
			string temp  = string.Format("{0}{1}{2}"
				, !isOtherSum ? "+" : string.Empty
				, tariff
				, isProcentage ? "%" : string.Empty);
			return temp;
		}

		public double CountTariff()
		{
			if(isProcentage)
			{
				// Percent becomes a factor: 50% gives 0.5, while a fixed value like 2.0 is
				// returned unchanged.
				return tariff / 100.0;
			}
			else
			{
				return tariff;
			}
		}

		/// <summary>
		/// A percentage is always Index whatever its sign; for a fixed amount only the "+" prefix
		/// decides between Fixed and OtherSum.
		/// </summary>
		public PayTariffType GetTariffType()
		{
			if(isProcentage)
			{
				return PayTariffType.Index;
			}
			else
			{
				if(isOtherSum)
				{
					return PayTariffType.OtherSum;
				}
				else
				{
					return PayTariffType.Fixed;
				}
			}
		}
	}
}
