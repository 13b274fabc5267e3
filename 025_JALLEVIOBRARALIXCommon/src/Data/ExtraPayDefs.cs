/*
 * Keeps extra pay definitions per edition in an in-memory table and turns each row's PAY_RULE text
 * into a tariff. A rule is a comma-separated list: the first entry is the default number, and
 * later entries carry a parameter condition. GetTariffReqParams tells a caller which parameters
 * (AGE, REGION, DEP_REGION) the rule mentions. The caller fills in their values, and GetTariff
 * picks the best matching entry through getTariffString and PaymentDef. Edition helpers delete,
 * copy and list rows by EDITION_ID, text helpers build display names, and EncodeAsXml and
 * LoadFromXml move single rows to and from XML without their IDs.
 */
using System;
using System.Data;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using static JALLEVIO.BRARALIX.Common.Configuration;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Typed class.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class ExtraPayDefs :	DataTable
	{
		public const string TABLE_NAME = "EXTRA_PAY_DEFS";
		public const string DEF_ID_FIELD = "DEF_ID";
		public const string EDITION_ID_FIELD = "EDITION_ID"; 
		public const string ORDER_INDEX_FIELD = "ORDER_INDEX"; 
		public const string TYPE_FIELD = "TYPE"; 
		public const string NAME_FIELD = "NAME"; 
		public const string PAY_RULE_FIELD = "PAY_RULE"; 
		public const string ORIGINAL_SAL_FIELD = "ORIGINAL_SAL";
		public const string DAYLY_SAL_FIELD = "DAYLY_SAL"; 		
		public const string WORK_DAYS_FIELD = "WORK_DAYS";
		
		public ExtraPayDefs()
		{
			buildTable();
		}

		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn col;
			// DEF_ID is an auto-increment primary key starting at 1, so new rows, including
			// copies, get their own ID from NewRow. NAME and the three flag columns may be null.
			col = Columns.Add(DEF_ID_FIELD, typeof(Int32));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { col };
			Columns.Add(EDITION_ID_FIELD, typeof(Int32)).AllowDBNull = false;
			Columns.Add(ORDER_INDEX_FIELD, typeof(Int32)).AllowDBNull = false;
			Columns.Add(TYPE_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(NAME_FIELD, typeof(string));
			Columns.Add(PAY_RULE_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(ORIGINAL_SAL_FIELD, typeof(bool));
			Columns.Add(DAYLY_SAL_FIELD, typeof(bool));
			Columns.Add(WORK_DAYS_FIELD, typeof(bool));		
		}

		public void DeleteEdition(int editionID)
		{
			DataRow[] rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
			foreach(DataRow row in rows)
			{
				row.Delete();
			}
		}

		/// <summary>
		/// Deletes every current row of the target edition, then clones the source rows into it
		/// with new DEF_IDs. Deleted rows drop out of Select's current-row view, so passing the
		/// same ID twice leaves that edition empty.
		/// </summary>
		public void CopyEdition(int copyEditionID, int editionID)
		{
			// Remove all rows from the edition to copy into
			DataRow[] rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
			foreach(DataRow row in rows)
			{
				row.Delete();
			}

			// Then copy from "Copy from Edition" to 
			rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, copyEditionID));
			foreach(DataRow row in rows)
			{
				DataRow newRow = NewRow();
				newRow[EDITION_ID_FIELD] = editionID;
				newRow[ORDER_INDEX_FIELD] = row[ORDER_INDEX_FIELD];
				newRow[TYPE_FIELD] = row[TYPE_FIELD];
				newRow[NAME_FIELD] = row[NAME_FIELD];
				newRow[PAY_RULE_FIELD] = row[PAY_RULE_FIELD];
				newRow[ORIGINAL_SAL_FIELD] = row[ORIGINAL_SAL_FIELD];
				newRow[DAYLY_SAL_FIELD] = row[DAYLY_SAL_FIELD];
				newRow[WORK_DAYS_FIELD] = row[WORK_DAYS_FIELD];
				Rows.Add(newRow);
			}

		}

		public bool ContainsExtraPayDef(string extraPayType, int editionID)
		{
			return GetEditionRows(editionID, extraPayType).Length > 0;
		}

		public DataRow[] GetEditionRows(int editionID)
		{
			return Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID), string.Format("{0} ASC", ORDER_INDEX_FIELD));
		}

		public DataRow[] GetEditionRows(
			int editionID, string extraPayType)
		{
			// Single quotes in the type are doubled so the value stays one string literal inside
			// the Select filter expression.
			return Select(string.Format("{0} = {1} AND {2} = '{3}'", EDITION_ID_FIELD, editionID, TYPE_FIELD,
				extraPayType != null ? extraPayType.Replace("'", "''") : null));
		}

		public static ExtraPayTypes GetExtraPayType(DataRow extraPayDef)
		{
			return (ExtraPayTypes)DataHelper.ToEnum(extraPayDef[ExtraPayDefs.TYPE_FIELD], typeof(ExtraPayTypes),
				ExtraPayTypes.Other);
		}

		public static string GetExtraPayTypeText(DataRow extraPayDef)
		{
			string paymentTypeString = DataHelper.ToString(extraPayDef[TYPE_FIELD]);

			paymentTypeString = CommonFunctions.Translate(paymentTypeString);

			// optional user defined name has been defined
			string name = DataHelper.ToString(extraPayDef[NAME_FIELD]);
			// With a name the result is the translated type followed by the name in brackets, e.g.
			// "<type> (Night)"; otherwise it is the translated type alone.
			if(name != null)
			{
				return string.Format("{0} ({1})", paymentTypeString, name);
			}
			else
			{
				return paymentTypeString;
			}
		}

		public static string GetExtraPayRuleText(DataRow extraPayDef)
		{
			string rule = DataHelper.ToString(extraPayDef[PAY_RULE_FIELD]);
			return rule;
		}

		public static string GetExtraPayText(DataRow extraPayDef)
		{
			string typeText = GetExtraPayTypeText(extraPayDef);
			string rule = DataHelper.ToString(extraPayDef[PAY_RULE_FIELD]);
			return string.Format("{0} {1}", typeText, rule);
		}

		/// <summary>
		/// Combines the type, the name and the calculated tariff.
		/// E.g. when N is -8, and the function in N is +8, it returns "Extra_Holiday_Function (+8)"
		/// </summary>
		public static string GetIntShortName(DataRow extraPayDef, string intTariffString)
		{
			string type = DataHelper.ToString(extraPayDef[TYPE_FIELD]);
			string name = DataHelper.ToString(extraPayDef[NAME_FIELD]);
			// Without a name, type "Holiday" and tariff "+8" give "Extra_Holiday (+8)". The type
			// text here is not translated.
			if(name != null)
			{
				return string.Format("Extra_{0}_{1} ({2})", type, name, intTariffString);
			}
			else
			{
				return string.Format("Extra_{0} ({1})", type, intTariffString);
			}			
		}

		public static string GetSortedKey(DataRow extraPayDefRow)
		{
			// Pads the order index to three digits so keys sort as text in index order, e.g. 7
			// gives "007", which comes before "012" for 12. Text order matches number order only
			// for indexes from 0 to 999, since larger values keep all their digits.
			return ((int)extraPayDefRow[ORDER_INDEX_FIELD]).ToString("000");
		}

		public void UpdateExtraPaySetEditionIDs(System.Collections.Hashtable newExtraPaySetEditionTable)
		{
			DataHelper.ReplaceIDs(this, newExtraPaySetEditionTable, EDITION_ID_FIELD);
		}

		public static bool IsOriginalPay(DataRow extraPay)
		{
			return DataHelper.ToBool(extraPay[ORIGINAL_SAL_FIELD], false);
		}

		public static bool IsDaylyPay(DataRow extraPay)
		{
			return DataHelper.ToBool(extraPay[DAYLY_SAL_FIELD], false);
		}

		public static bool IsOnlyWorkDayPay(DataRow extraPay)
		{
			return DataHelper.ToBool(extraPay[WORK_DAYS_FIELD], false);
		}

		/// <summary>
		/// Prepares a dictionary for parameters required to evaluate which pay
		/// rule (= tariff) should be used, e.g. AGE, REGION, DEP_REGION
		/// </summary>
		/// <returns>A dictionary with keys from PaymentDefParamTypes</returns>
		public static System.Collections.Generic.IDictionary<PaymentDefParamTypes, object> GetTariffReqParams(DataRow extraPayDefRow)
		{
			System.Collections.Generic.IDictionary<PaymentDefParamTypes, object> paramsReq =
                new System.Collections.Generic.Dictionary<PaymentDefParamTypes, object>();

			// Detection is a plain substring test on the rule, so a rule naming DEP_REGION also
			// matches REGION and gets both keys. Values start as null and the caller must fill
			// them in, since getTariffString looks up each condition's key in this dictionary.
			string rule = (string)extraPayDefRow[PAY_RULE_FIELD];
			if(rule.Contains(PaymentDefParamTypes.AGE.ToString()))
				paramsReq.Add(PaymentDefParamTypes.AGE, null);
			if(rule.Contains(PaymentDefParamTypes.REGION.ToString()))
				paramsReq.Add(PaymentDefParamTypes.REGION, null);
			if(rule.Contains(PaymentDefParamTypes.DEP_REGION.ToString()))
				paramsReq.Add(PaymentDefParamTypes.DEP_REGION, null);
			
			return paramsReq;
		}

		/// <summary>
		/// Sets the correct tariff string, e.g. in an ExtraPayPeriodReport. The tariff string
		/// can be affected by the employee features, which in such report can only be defined by
		/// the report itself. Note that extra pay definitions can have more than one tariff, each
		/// with its corresponding parameters for when it should be used, e.g.
		/// "-8, +8 (age = 60)". Thus all pay definitions must be evaluated by the parameters
		/// returned by this method.
		/// </summary>
		/// <param name="extraPayDefRow">A pay definition from table ExtraPayDefs</param>
		/// <param name="paramsReq">Report defined parameters required to evaluate the pay definition.
		/// Query (from this method) these by GetTariffReqParams.</param>
		public static double GetTariff(DataRow extraPayDefRow,
            System.Collections.Generic.IDictionary<PaymentDefParamTypes, object> paramsReq, string countryCode, Countries countries,
			out bool isPercentage,
			out string tariffString,
			out string intTariffString)
		{
			// The chosen number text is kept unchanged in intTariffString. A trailing % marks a
			// percentage, which is stripped before parsing with the invariant culture, so "12.5%"
			// returns 0.125 and tariffString shows the value with a percent sign. Plain amounts
			// are returned as parsed, and tariffString is that amount formatted as money for
			// countryCode. double.Parse throws if the chosen text is not a number.
			string foundTariffString = getTariffString(extraPayDefRow, paramsReq);
			intTariffString = foundTariffString;
			isPercentage = foundTariffString.EndsWith("%");

			if(isPercentage)
				foundTariffString = foundTariffString.Substring(0, foundTariffString.Length-1);

			double tariff = double.Parse(foundTariffString, NumberFormatInfo.InvariantInfo);
			
			if(isPercentage)
			{
				tariffString = string.Format("{0}%", tariff);
				return tariff / 100;
			}
			else
			{
				tariffString = CommonFunctions.FormatConvertMoney(countryCode, tariff,
					Options.ConvertToCurrency, countries);
				return tariff;
			}
		}

		/// <param name="paramsReq">Based on PaymentDefParamTypes</param>
		private static string getTariffString(DataRow extraPayDefRow, System.Collections.Generic.IDictionary<PaymentDefParamTypes, object> paramsReq)
		{
			// Entry 0 is the default tariff. Each later entry that parses with a parameter
			// condition, and whose condition holds, is a candidate; the candidate whose compare
			// value lies closest to the supplied value wins. Example: with the rule "-8, +8 (AGE >
			// 50), +10 (AGE > 60)" and AGE 65, the differences are 15 and 5, so "+10" is returned.
			// With AGE 40 neither condition holds and "-8" is returned.
			string rule = (string)extraPayDefRow[PAY_RULE_FIELD];
 
			// Split tariff field into segments
			string[] tariffParts = rule.Split(new char[]{','}, StringSplitOptions.RemoveEmptyEntries);

			double priority = double.MaxValue;
			string foundNumberPart = null;

			// Loop through the parts, starting with the second
			// first one is default tariff, if no favourable params are found it 
			// will be used
			for(int i=1; i<tariffParts.Length; i++)
			{
				string paymentString = tariffParts[i];
				PaymentDef paymentDef;
				if(PaymentDef.TryParse(paymentString, true, true, out paymentDef))
				{
					double diff;
					// paramsReq must contain the key for each condition's parameter type, or the
					// dictionary indexer throws KeyNotFoundException. A null or DBNull value just
					// fails the condition.
					if(paymentDef.IsParamValueOK(paramsReq[paymentDef.ParamType], out diff))
					{
						// check if more prioritized
						if(diff < priority)
						{
							// Only a strictly smaller difference replaces the current choice, so
							// among equally close matches the earliest entry is kept.
							foundNumberPart = paymentDef.NumberPart;
							priority = diff;
						}
					}
				}
			}

			return foundNumberPart != null ? foundNumberPart : tariffParts[0];
		}

		public static string GetDetailsDesc(DataRow extraPay)
		{
			bool isDaylyPay = IsDaylyPay(extraPay);
			bool isOriginalPay = IsOriginalPay(extraPay);
			// Both flags give DaylyOriginalSal, the daily flag alone gives DaylySal, the original
			// flag alone gives OriginalSal, and neither gives null.
			if(isDaylyPay)
			{
				if(isOriginalPay)
					return Resources.GetString("DaylyOriginalSal");
			}

			if(isDaylyPay)
				return Resources.GetString("DaylySal");
			else if(isOriginalPay)
				return Resources.GetString("OriginalSal");
			else
				return null;
		}

		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// DEF_ID and EDITION_ID are not written; LoadFromXml gets the edition from its caller,
			// and NewRow supplies a new DEF_ID.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlInt(row, ORDER_INDEX_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PAY_RULE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, ORIGINAL_SAL_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, DAYLY_SAL_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, WORK_DAYS_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, int editionID)
		{
			DataRow newRow = NewRow();
			newRow[EDITION_ID_FIELD] = editionID;
			DataHelper.ReadXmlString(node, ORDER_INDEX_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, TYPE_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, NAME_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, PAY_RULE_FIELD, ref newRow);
			DataHelper.ReadXmlBool(node, ORIGINAL_SAL_FIELD, ref newRow);
			DataHelper.ReadXmlBool(node, DAYLY_SAL_FIELD, ref newRow);
			DataHelper.ReadXmlBool(node, WORK_DAYS_FIELD, ref newRow);
			Rows.Add(newRow);
		}
	}

	/// <summary>
	/// Holds one line of an extra pay report: display name, sort key, amount and internal name. As
	/// a struct it is copied on assignment.
	/// </summary>
	public struct ExtraPayReportItem
	{
		private string name;
		private string sortKey;
		private double salary;
		private string intName;

		public string Name
		{
			get { return name;}
			set { name = value;}
		}

		public string SortKey
		{
			get { return sortKey;}
			set { sortKey = value;}
		}

		public double Salary
		{
			get { return salary;}
			set { salary = value;}
		}

		public string IntName
		{
			get { return intName;}
			set { intName = value;}
		}

		public ExtraPayReportItem(string name, string sortKey, double salary, string intName)
		{
			this.name = name;
			this.sortKey = sortKey;
			this.salary = salary;
			this.intName = intName;
		}
	}
}
