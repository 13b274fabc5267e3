/*
 * Keeps salary account definitions and manual pay entries in typed DataTables, and each table
 * builds its own schema in its constructor. An account is looked up from a description string in
 * three steps. SplitAccountDescString cuts the string into a type part and a parameter part.
 * findAccountRows turns the type part's prefix into a row filter ordered by name, special date and
 * area. findAccount then walks those rows for an exact parameter match or a fallback. The same
 * rows are rendered as localized text and sort keys, written to and read from XML grouped by
 * account type, and summarized into an account-type table.
 */
namespace JALLEVIO.BRARALIX.Common.Data
{
	using System;
	using System.Collections;
	using System.ComponentModel;
	using System.Data;
	using System.Text;
	
	
	/// <summary>
	/// Typed table of salary accounts. All lookup helpers take raw DataRows, so they also work on
	/// rows copied from another instance with the same columns.
	/// </summary>
	[DesignerCategory("Code")]
	public class SalaryAccounts : DataTable
	{
		public const string TABLE_NAME = "SALARY_ACCOUNTS";
		public const string TABLE_NAME_TYPES = "SALARY_ACCOUNTS_TYPES";

		//### Column names / type
		public const string ID_FIELD = "ID"; // int	PK
		public const string ACCOUNT_TYPE_FIELD = "ACCOUNT_TYPE"; // string
		public const string PAY_PERIOD_TYPE_FIELD = "PAY_PERIOD_TYPE"; // string N
		public const string PAY_PERIOD_NAME_FIELD = "PAY_PERIOD_NAME"; // string null
		public const string PARAMETERS_FIELD = "PARAMETERS"; // string null
		public const string AREA_FIELD = "AREA"; // string null
		public const string SPECIAL_DAY_DATE_FIELD = "SPECIAL_DAY_DATE"; // datetime null
		public const string INTERN_ACCOUNT_ID_FIELD = "INTERN_ACCOUNT_ID"; // int N
		public const string EXPORT_ACCOUNT_ID_FIELD = "EXPORT_ACCOUNT_ID"; // string null
		public const string DESCRIPTION_FIELD = "DESCRIPTION"; // string null
		public const string SORT_STRING_FIELD = "SORT_STRING";

		//### Table for account types
		public const string TYPE_TABLE_VALUE_FIELD = "VALUE";
		public const string TYPE_TABLE_NAME_FIELD = "NAME";

		public SalaryAccounts()
		{
			buildTable();
		}
		
		/// <summary>
		/// ID auto-increments from 1 and is the primary key. PAY_PERIOD_TYPE and INTERN_ACCOUNT_ID
		/// reject nulls, so any row must have both set before Rows.Add.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			DataColumn column;
			
			column = Columns.Add(SalaryAccounts.ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{column};
			
			Columns.Add(SalaryAccounts.ACCOUNT_TYPE_FIELD, typeof(string));

			column = Columns.Add(SalaryAccounts.PAY_PERIOD_TYPE_FIELD, typeof(string));
			column.AllowDBNull = false;

			Columns.Add(SalaryAccounts.PAY_PERIOD_NAME_FIELD, typeof(string));

			Columns.Add(SalaryAccounts.PARAMETERS_FIELD, typeof(string));

			Columns.Add(SalaryAccounts.AREA_FIELD, typeof(string));

			Columns.Add(SalaryAccounts.SPECIAL_DAY_DATE_FIELD, typeof(DateTime));

			column = Columns.Add(SalaryAccounts.INTERN_ACCOUNT_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			Columns.Add(SalaryAccounts.EXPORT_ACCOUNT_ID_FIELD, typeof(string));

			Columns.Add(SalaryAccounts.DESCRIPTION_FIELD, typeof(string));

			// SORT_STRING is never derived by the schema; GetSortString fills it through
			// UpdateSortStrings or LoadFromXml.
			Columns.Add(SORT_STRING_FIELD, typeof(string));
		}
		
		/// <summary>
		/// Same text as GetLocalParamDesc with the account type prefix included and the PARAMETERS
		/// value left out.
		/// </summary>
		public static string GetLocalPayPeriodName(DataRow account, AbsenceReasons absenceReasons)
		{
			return GetLocalParamDesc(account, true, false, absenceReasons);
		}

		/// <summary>
		/// Builds the text in this order: the translated pay period type, then the account type
		/// prefix for non-Salary accounts, then the name in parentheses, then the day definition in
		/// parentheses, then the parameters after a space. For example, a Manual row with name
		/// "Bonus", one day atom and parameters "50" gives "&lt;type&gt; &lt;period&gt; (Bonus)
		/// (&lt;day&gt;) 50".
		/// </summary>
		public static string GetLocalParamDesc(DataRow account, bool withAccountType, bool withParams, AbsenceReasons absenceReasons)
		{
			SalaryAccountTypes accountType = GetAccountType(account);
			PayPeriodTypes payPeriodType = GetPayPeriodType(account);

			string paramDesc = CommonFunctions.Translate(account[PAY_PERIOD_TYPE_FIELD]);

			if (withAccountType && accountType != SalaryAccountTypes.Salary)
				paramDesc = string.Format("{0} {1}", GetLocalAccountTypeString(account), paramDesc);
	
			string payPeriodName = DataHelper.ToString(account[PAY_PERIOD_NAME_FIELD]);
			int absenceAccountId;
			// Only Salary absence rows whose name parses as an integer are resolved through
			// absenceReasons. Any other name is shown as stored, and absenceReasons is not touched
			// in that case.
			if (accountType == SalaryAccountTypes.Salary && payPeriodType == PayPeriodTypes.Absence && int.TryParse(payPeriodName, out absenceAccountId))
				payPeriodName = absenceReasons.GetAbsenceReasonFullName(absenceAccountId);
			if (payPeriodName != null && payPeriodName.Length > 0)
				paramDesc = string.Format("{0} ({1})", paramDesc, payPeriodName);
			
			// GetDayDefString returns null only when AREA is empty. An area whose atoms all fail
			// to parse yields an empty string, which still appends the parentheses.
			string dayDef = GetDayDefString(account);
			if (dayDef != null)
				paramDesc = string.Format("{0} ({1})", paramDesc, dayDef);

			if (withParams)
			{
				string paramString = DataHelper.ToString(account[PARAMETERS_FIELD]);
				if (paramString != null && paramString.Length > 0)
					return string.Format("{0} {1}", paramDesc, paramString);
			}

			return paramDesc;
		}

		/// <summary>
		/// The same PAY_PERIOD_TYPE text is parsed against a different enum for Manual, ExtraPay
		/// and other accounts. The resulting integer is therefore only comparable between rows of
		/// one account type.
		/// </summary>
		public static int GetIntPayPeriodType(DataRow account)
		{
			SalaryAccountTypes accountType = GetAccountType(account);

			if (accountType == SalaryAccountTypes.Manual)
				return (int)GetManualPayPeriodType(account);
			else if (accountType == SalaryAccountTypes.ExtraPay)
				return (int)GetExtraPayPeriodType(account);
			else
				return (int)GetPayPeriodType(account);
		}

		public static PayPeriodTypes GetPayPeriodType(DataRow account)
		{
			return (PayPeriodTypes)DataHelper.ToEnum(account[PAY_PERIOD_TYPE_FIELD], typeof(PayPeriodTypes), PayPeriodTypes.None);
		}

		public static ManualPayPeriodTypes GetManualPayPeriodType(DataRow account)
		{
			return (ManualPayPeriodTypes)DataHelper.ToEnum(account[PAY_PERIOD_TYPE_FIELD], typeof(ManualPayPeriodTypes), ManualPayPeriodTypes.None);
		}
		
		public static ExtraPayTypes GetExtraPayPeriodType(DataRow account)
		{
			return (ExtraPayTypes)DataHelper.ToEnum(account[PAY_PERIOD_TYPE_FIELD], typeof(ExtraPayTypes), ExtraPayTypes.None);
		}

		/// <summary>
		/// Salary is passed as the fallback. FindAccountRows mirrors this by selecting Salary rows
		/// as those whose ACCOUNT_TYPE is null.
		/// </summary>
		public static SalaryAccountTypes GetAccountType(DataRow account)
		{
			return (SalaryAccountTypes)DataHelper.ToEnum(account[ACCOUNT_TYPE_FIELD], typeof(SalaryAccountTypes), SalaryAccountTypes.Salary);
		}

		/// <summary>
		/// Both numbers are zero-padded to two digits so that string order follows numeric order.
		/// For example, an account type value of 2 and a period value of 5 with parameters "50"
		/// give "02_05_50"; without parameters the result is "02_05".
		/// </summary>
		public static string GetSortString(DataRow account)
		{
			SalaryAccountTypes account_type = GetAccountType(account);
			int pay_period_type = GetIntPayPeriodType(account);

			string paramString = DataHelper.ToString(account[PARAMETERS_FIELD]);
			if (paramString != null && paramString.Length > 0)
				return string.Format("{0:00}_{1:00}_{2}", (int)account_type, pay_period_type, paramString);
			else
				return string.Format("{0:00}_{1:00}", (int)account_type, pay_period_type);
		}

		public static string GetLocalAccountTypeString(DataRow account)
		{
			SalaryAccountTypes accountType = GetAccountType(account);
			return CommonFunctions.Translate(accountType.ToString());
		}

		/// <summary>
		/// Deleted rows are skipped because their current values cannot be read.
		/// </summary>
		public void UpdateSortStrings()
		{
			foreach (DataRow account in this.Rows)
				if (account.RowState != DataRowState.Deleted)
				{
					// Rows that were Unchanged are accepted again after the write, so that
					// refreshing the sort key does not mark them Modified. Added and Modified rows
					// keep their state.
					bool doAcceptChanges = account.RowState == DataRowState.Unchanged;
					account[SORT_STRING_FIELD] = GetSortString(account);
					if (doAcceptChanges)
						account.AcceptChanges();
				}
		}

		/// <summary>
		/// The Hashtable serves only as a set of names, so the returned order follows its key order
		/// and not the row order.
		/// </summary>
		public string[] GetDistinctManualNames()
		{
			Hashtable hashtable = new Hashtable();

			DataRow[] arRows = Select(
				string.Format("{0} = '{1}' AND {2} = '{3}' AND NOT {4} IS NULL", PAY_PERIOD_TYPE_FIELD, ManualPayPeriodTypes.Other.ToString(),
				ACCOUNT_TYPE_FIELD, SalaryAccountTypes.Manual, PAY_PERIOD_NAME_FIELD));

			foreach (DataRow row in arRows)
			{
				string typeName = (string)row[PAY_PERIOD_NAME_FIELD];
				if (!hashtable.Contains(typeName))
					hashtable.Add(typeName, null);
			}
			
			string[] arTypeNames = new string[hashtable.Count];
			hashtable.Keys.CopyTo(arTypeNames, 0);

			return arTypeNames;
		}

		/// <summary>
		/// Walks rows of every account id (-1) for this description. It returns false at the first
		/// row without an area, true at the first row whose area contains 'H', and false if neither
		/// case occurs.
		/// </summary>
		public bool CheckIfHolidayRuleExists(string accountDesc, DateTime date)
		{
			string typeString, paramString;
			DataRow[] accountRows = findAccountRows(accountDesc, -1, out typeString, out paramString);

			string strH = 'H'.ToString();
			foreach (DataRow accountRow in accountRows)
			{
				string areaString = DataHelper.ToString(accountRow[AREA_FIELD]);
				if (areaString == null)
					return false;
				if (areaString.Contains(strH))
					return true;
			}
			return false;
		}

		public DataRow FindAccount(string accountDesc, int accountTypeID, bool isHoliday, DateTime specDayDate)
		{
			string typeString, paramString;
			DataRow[] accountRows = findAccountRows(accountDesc, accountTypeID, out typeString, out paramString);
			return findAccount(accountRows, paramString, isHoliday, specDayDate);
		}

		/// <summary>
		/// The prefix of the type part chooses the filter. Descending sort places rows with a name,
		/// special date or area ahead of rows where those are null, so findAccount meets the more
		/// specific rows first.
		/// </summary>
		private DataRow[] findAccountRows(string accountDesc, int accountTypeID, out string typeString, out string paramString)
		{
			SplitAccountDescString(accountDesc, out typeString, out paramString);

			DataRow[] arRows;

			bool isManual = typeString.StartsWith("Manual_");
			bool isExtra = typeString.StartsWith("Extra_");
			bool isAbsence = typeString.StartsWith("Absence_");
			bool isShiftRole = typeString.StartsWith("ShiftRole_");
			
			string orderString = string.Format("{0} DESC, {1} DESC, {2} DESC", PAY_PERIOD_NAME_FIELD, SPECIAL_DAY_DATE_FIELD, AREA_FIELD);
			
			if (isManual)
			{
				// 7 is the length of "Manual_". For "Manual_Other_Bonus" the remainder
				// "Other_Bonus" has its underscore at index 5, giving type "Other" and name
				// "Bonus". Rows carrying that name or no name qualify.
				string shrinkedTypeString = typeString.Substring(7);
				int idx = shrinkedTypeString.IndexOf('_');
				string optionalName = (idx > 0 ? shrinkedTypeString.Substring(idx + 1) : null);

				if (idx > 0)
				{
					shrinkedTypeString = shrinkedTypeString.Substring(0, idx);

					arRows = Select(
						string.Format("{0} = '{1}' AND {2} = '{3}' AND ({4} = '{5}' OR {4} IS NULL)", PAY_PERIOD_TYPE_FIELD, shrinkedTypeString, ACCOUNT_TYPE_FIELD, SalaryAccountTypes.Manual.ToString(),
						PAY_PERIOD_NAME_FIELD, optionalName),
						orderString);
				}
				else
					arRows = Select(
						string.Format("{0} = '{1}' AND {2} = '{3}' AND {4} IS NULL", PAY_PERIOD_TYPE_FIELD, shrinkedTypeString, ACCOUNT_TYPE_FIELD, SalaryAccountTypes.Manual.ToString(),
						PAY_PERIOD_NAME_FIELD),
						orderString);
			}
			else if (isExtra)
			{
				// 6 is the length of "Extra_"; the split works as in the Manual branch, but for
				// ExtraPay accounts.
				string shrinkedTypeString = typeString.Substring(6);
				int idx = shrinkedTypeString.IndexOf('_');
				string optionalName = (idx > 0 ? shrinkedTypeString.Substring(idx + 1) : null);

				if (idx > 0)
				{
					shrinkedTypeString = shrinkedTypeString.Substring(0, idx);

					arRows = Select(
						string.Format("{0} = '{1}' AND {2} = '{3}' AND ({4} = '{5}' OR {4} IS NULL)", PAY_PERIOD_TYPE_FIELD, shrinkedTypeString, ACCOUNT_TYPE_FIELD, SalaryAccountTypes.ExtraPay.ToString(),
						PAY_PERIOD_NAME_FIELD, optionalName),
						orderString);
				}
				else
					arRows = Select(
						string.Format("{0} = '{1}' AND {2} = '{3}' AND {4} IS NULL", PAY_PERIOD_TYPE_FIELD, shrinkedTypeString, ACCOUNT_TYPE_FIELD, SalaryAccountTypes.ExtraPay.ToString(),
						PAY_PERIOD_NAME_FIELD),
						orderString);
			}
			else if (isAbsence)
			{
				// The id is compared against PAY_PERIOD_NAME, which holds an absence reason id
				// (LoadFromXml parses it as an int). When accountTypeID is -1 the clause "-1 = -1"
				// holds, so every Absence row qualifies.
				string shrinkedTypeString = typeString.Substring(8);
				
				arRows = Select(
					string.Format("{0} = '{1}' AND ({2} = '{3}' OR {2} IS NULL OR {3} = -1)", PAY_PERIOD_TYPE_FIELD, PayPeriodTypes.Absence.ToString(),
					PAY_PERIOD_NAME_FIELD, accountTypeID),
					orderString);
			}
			else if (isShiftRole)
			{
				// 10 is the length of "ShiftRole_"; the rest of the type part is matched as the
				// row's name.
				string shrinkedTypeString = typeString.Substring(10);
				
				arRows = Select(
					string.Format("{0} = '{1}' AND ({2} = '{3}' OR {2} IS NULL)", PAY_PERIOD_TYPE_FIELD, PayPeriodTypes.ShiftRole.ToString(), PAY_PERIOD_NAME_FIELD, shrinkedTypeString),
					orderString);
			}
			else
			{
				// Any other type part must equal PAY_PERIOD_TYPE exactly, with no name or account
				// type condition.
				arRows = Select(
					string.Format("{0} = '{1}'", PAY_PERIOD_TYPE_FIELD, typeString),
					orderString);
			}

			return arRows;
		}

		/// <summary>
		/// For "Manual_Other_Bonus (+50|x)", the split at " (" gives type "Manual_Other_Bonus" and
		/// "(+50|x)". The parentheses are stripped and the text is cut at the bar, which yields
		/// "+50". Without " (" the last space splits the string, so "Overtime 50" gives "Overtime"
		/// and "50". With no split point, or one at index 0, the whole string is the type and the
		/// parameter is empty.
		/// </summary>
		public static void SplitAccountDescString(string accountDesc, out string typeString, out string paramString)
		{
			int idx = accountDesc.IndexOf(" (");
			if (idx == -1)
				idx = accountDesc.LastIndexOf(' ');

			typeString = (idx > 0 ? accountDesc.Substring(0, idx) : accountDesc);
			paramString = (idx > 0 ? accountDesc.Substring(idx + 1) : string.Empty);
			
			if (paramString.Length > 0)
			{
				if (paramString.StartsWith("("))
					paramString = paramString.Substring(1);
	
				if (paramString.EndsWith(")"))
					paramString = paramString.Substring(0, paramString.Length - 1);
	
				int idxBar = paramString.IndexOf('|');
				if (idxBar != -1)
					paramString = paramString.Substring(0, idxBar).Trim();
			}
		}

		/// <summary>
		/// Uses the same Absence filter and ordering as findAccountRows, then the same row choice.
		/// </summary>
		public DataRow FindAbsenceAccount(string paramString, string name, int accountTypeID, bool isHoliday, DateTime specDayDate)
		{
			string orderString = string.Format("{0} DESC, {1} DESC, {2} DESC", PAY_PERIOD_NAME_FIELD, SPECIAL_DAY_DATE_FIELD, AREA_FIELD);
				
			DataRow[] accountRows = Select(
				string.Format("{0} = '{1}' AND ({2} = '{3}' OR {2} IS NULL OR {3} = -1)", PAY_PERIOD_TYPE_FIELD, PayPeriodTypes.Absence.ToString(),
				PAY_PERIOD_NAME_FIELD, accountTypeID),
				orderString);

			return findAccount(accountRows, paramString, isHoliday, specDayDate);
		}
		
		/// <summary>
		/// Order matters: the first qualifying row wins. A row with a name and no parameters
		/// matches at once. A row with no parameters matches when the caller also has none. A row
		/// with parameters matches if its comma list contains paramString. The first row with no
		/// parameters is kept as a default when the caller has parameters. Rows with parameters are
		/// passed over when the caller has none.
		/// </summary>
		private DataRow findAccount(DataRow[] accountRows, string paramString, bool isHoliday, DateTime specDayDate)
		{
			DataRow defaultAccount = null;
			foreach (DataRow accountRow in accountRows)
			{
				string areaString = DataHelper.ToString(accountRow[AREA_FIELD], string.Empty);
				DateTime accountSpecialDate = DataHelper.ToDateTime(accountRow[SPECIAL_DAY_DATE_FIELD], DateTime.MinValue);
				string paramStringInRow = DataHelper.ToString(accountRow[PARAMETERS_FIELD], string.Empty);
				string nameInRow = DataHelper.ToString(accountRow[PAY_PERIOD_NAME_FIELD], string.Empty);
				
				bool isAreaDefined = areaString.Length > 0;
				// A row with an area counts only on a matching day: its area contains "H" and
				// isHoliday is true, or its area contains "S" and SPECIAL_DAY_DATE equals
				// specDayDate exactly. Rows without an area apply on every day.
				bool isMatchingDay =
					(areaString.Contains("H") && isHoliday == true) ||
					(areaString.Contains("S") && accountSpecialDate == specDayDate);

				if (isAreaDefined && !isMatchingDay)
					continue;

				if (nameInRow.Length > 0 && paramStringInRow.Length == 0)
					return accountRow;
				else if (paramStringInRow.Length == 0 && paramString.Length == 0)
					return accountRow;
				else if (paramStringInRow.Length > 0 && paramString.Length > 0)
				{
					// Entries are compared exactly, without trimming. With "50,100" a paramString
					// of "100" matches, while with "50, 100" it does not, because the entry is "
					// 100".
					string[] arParams = paramStringInRow.Split(new char[]{','}, StringSplitOptions.RemoveEmptyEntries);

					foreach (string accountParam in arParams)
						if (accountParam == paramString)
							return accountRow;
				}
				else if (paramStringInRow.Length == 0 && paramString.Length > 0 && defaultAccount == null)
				{
					// we have a default account and we don't have a match
					defaultAccount = accountRow;
				}
			}

			return defaultAccount; //matches nothing in particularly
		}

		/// <summary>
		/// Salary accounts are stored with a null ACCOUNT_TYPE; every other type is matched by its
		/// enum name.
		/// </summary>
		private DataRow[] FindAccountRows(SalaryAccountTypes accountType)
		{
			if (accountType == SalaryAccountTypes.Salary)
				return Select(string.Format("{0} IS NULL", ACCOUNT_TYPE_FIELD));
			else
				return Select(string.Format("{0} = '{1}'", ACCOUNT_TYPE_FIELD, accountType.ToString()));
		}

		/// <summary>
		/// Each comma-separated atom of AREA is parsed against the row's special date, and the
		/// atoms that parse are joined with ", ". Atoms that fail to parse are dropped silently.
		/// </summary>
		public static string GetDayDefString(DataRow account)
		{
			string area = DataHelper.ToString(account[AREA_FIELD]);
			DateTime specialDate = DataHelper.ToDateTime(account[SPECIAL_DAY_DATE_FIELD]);
				
			if (area != null && area.Length > 0)
			{
				string[] arAtoms = area.Split(',');
				StringBuilder sb = new StringBuilder();

				PeriodDef pDef;
				foreach (string atom in arAtoms)
					if (PeriodDef.TryParse(atom, specialDate, out pDef))
					{
						if (sb.Length > 0)
							sb.Append(", ");
						sb.Append(pDef.GetTranslatedCodeString());
					}

				return sb.ToString();
			}

			return null;
		}

		/// <summary>
		/// Writes one element per account type, containing an element for each account of that
		/// type. The type row needs the VALUE and NAME columns that BuildAccountTypeTable creates.
		/// </summary>
		public static void EncodeAsXml(DataRow salaryAccountTypeRow, SalaryAccounts salaryAccounts, ref System.Xml.XmlWriter xmlWriter)
		{
			// VALUE is parsed back into the enum, so the written attribute is always the enum's
			// name.
			SalaryAccountTypes accountType = (SalaryAccountTypes)DataHelper.ToEnum(salaryAccountTypeRow[TYPE_TABLE_VALUE_FIELD], typeof(SalaryAccountTypes), SalaryAccountTypes.Salary);
			string accountTypeName = (string)salaryAccountTypeRow[TYPE_TABLE_NAME_FIELD];

			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME_TYPES));
			xmlWriter.WriteAttributeString(TYPE_TABLE_VALUE_FIELD, accountType.ToString());
			xmlWriter.WriteAttributeString(TYPE_TABLE_NAME_FIELD, accountTypeName);
	
			DataRow[] arAccountRows = salaryAccounts.FindAccountRows(accountType);

			foreach (DataRow accountRow in arAccountRows)
				EncodeAsXml(accountRow, ref xmlWriter);

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// ID and SORT_STRING are not written. LoadFromXml reads the same nine columns, gets a
		/// fresh ID from auto-increment and recomputes the sort key.
		/// </summary>
		public static void EncodeAsXml(DataRow row, ref System.Xml.XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			
			DataHelper.WriteXmlString(row, ACCOUNT_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PAY_PERIOD_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PAY_PERIOD_NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PARAMETERS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, AREA_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, SPECIAL_DAY_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, INTERN_ACCOUNT_ID_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, EXPORT_ACCOUNT_ID_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// The row is filled and validated before Rows.Add, so a failure leaves the table
		/// unchanged. A missing PAY_PERIOD_TYPE or INTERN_ACCOUNT_ID will fail at Rows.Add because
		/// those columns reject null.
		/// </summary>
		public void LoadFromXml(System.Xml.XmlNode node, AbsenceReasons absenceReasons)
		{
			DataRow newRow = this.NewRow();

			DataHelper.ReadXmlString(node, ACCOUNT_TYPE_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, PAY_PERIOD_TYPE_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, PAY_PERIOD_NAME_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, PARAMETERS_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, AREA_FIELD, ref newRow);
			DataHelper.ReadXmlDate(node, SPECIAL_DAY_DATE_FIELD, ref newRow);
			DataHelper.ReadXmlInt(node, INTERN_ACCOUNT_ID_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, EXPORT_ACCOUNT_ID_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref newRow);

			newRow[SORT_STRING_FIELD] = GetSortString(newRow);

			//after all columns are read from XML node, do some checks on account types

			PayPeriodTypes absenceType = GetPayPeriodType(newRow);
			
			if (absenceType == PayPeriodTypes.Absence && newRow[PAY_PERIOD_NAME_FIELD] != DBNull.Value)
			{
				// A non-numeric name on an Absence row throws FormatException here, before the
				// lookup.
				int absenceReasonID = int.Parse((string)newRow[PAY_PERIOD_NAME_FIELD], System.Globalization.NumberFormatInfo.InvariantInfo);

				if (absenceReasons.Rows.Find(absenceReasonID) == null)
					throw new ApplicationException(string.Format("Missing absence reason definition {0} in the database", absenceReasonID));
			}

			Rows.Add(newRow);
		}

		/// <summary>
		/// One row per distinct account type, keyed by the enum name. The localized name comes from
		/// the first non-deleted row of that type.
		/// </summary>
		public DataTable BuildAccountTypeTable()
		{
			DataTable typeTable = new DataTable();
			typeTable.TableName = TABLE_NAME_TYPES;

			DataColumn colAccountType = typeTable.Columns.Add(TYPE_TABLE_VALUE_FIELD, typeof(string));
			typeTable.PrimaryKey = new DataColumn[]{colAccountType};
			typeTable.Columns.Add(TYPE_TABLE_NAME_FIELD, typeof(string));

			foreach (DataRow row in Rows)
			{
				if (row.RowState == DataRowState.Deleted)
					continue;

				SalaryAccountTypes accountType = GetAccountType(row);
				string accountTypeID = accountType.ToString();

				if (typeTable.Rows.Find(accountTypeID) == null)
				{
					string accountTypeName = GetLocalAccountTypeString(row);
					typeTable.Rows.Add(new object[] {accountTypeID, accountTypeName});
				}
			}

			return typeTable;
		}
	}

	/// <summary>
	/// Typed table of manual pay entries per employee, department and date. Its rows are described
	/// by text helpers that use the same "Manual_" form the account lookup parses.
	/// </summary>
	[DesignerCategory("Code")]
	public class ManualPay : DataTable
	{
		public const string TABLE_NAME = "MANUAL_PAY";
		public const string ID_FIELD = "ID"; // int	PK
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string DATE_FIELD = "DATE";
		public const string TYPE_FIELD = "TYPE";
		public const string NAME_FIELD = "NAME";
		public const string MINUTES_FIELD = "MINUTES"; // optional
		public const string PAYMENT_FIELD = "PAYMENT"; // optional
		public const string NOTE_FIELD = "NOTE"; // optional

		public ManualPay()
		{
			buildTable();
		}
		
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			DataColumn column;
			
			column = Columns.Add(ManualPay.ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{column};

			column = Columns.Add(ManualPay.EMPLOYEE_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			column = Columns.Add(ManualPay.DEP_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			column = Columns.Add(ManualPay.DATE_FIELD, typeof(DateTime));
			column.AllowDBNull = false;

			column = Columns.Add(ManualPay.TYPE_FIELD, typeof(string));
			column.AllowDBNull = false;

			Columns.Add(ManualPay.NAME_FIELD, typeof(string));
			Columns.Add(ManualPay.MINUTES_FIELD, typeof(int));
			Columns.Add(ManualPay.PAYMENT_FIELD, typeof(string));
			Columns.Add(ManualPay.NOTE_FIELD, typeof(string));
		}
		
		/// <summary>
		/// The date is given as a yyyy-MM-dd literal, so any time of day in the argument is
		/// dropped.
		/// </summary>
		public DataRow[] Select(int employeeID, int depID, DateTime date)
		{
			return Select(string.Format("{0} = {1} AND {2} = {3} AND {4} = '{5}'",
				EMPLOYEE_ID_FIELD, employeeID,
				DEP_ID_FIELD, depID,
				DATE_FIELD, date.ToString("yyyy-MM-dd")));
		}

		/// <summary>
		/// For TYPE "Other", NAME "Bonus", PAYMENT "200", MINUTES 90 and a country code, the result
		/// is the translated type, then " (Bonus)", then " 200 &lt;currency symbol&gt;", then the
		/// hours text of 1:30 in parentheses. A payment starting with "+" or ending with "%" never
		/// gets a currency symbol.
		/// </summary>
		public static string GetTypeString(DataRow manualPayRow, string countryCode)
		{
			string minsString = string.Empty;
			if (HasHours(manualPayRow))
				minsString = string.Format(" ({0})", CommonFunctions.BuildHoursMinsString(GetHours(manualPayRow)));

			string paymentString = string.Empty;
			if (manualPayRow[PAYMENT_FIELD] != DBNull.Value)
			{
				paymentString = (string)manualPayRow[PAYMENT_FIELD];
				if (countryCode != null && ! paymentString.StartsWith("+") && ! paymentString.EndsWith("%"))
					paymentString = string.Format(" {0} {1}", paymentString, CommonFunctions.GetCurrencySymbol(countryCode));
				else
					paymentString = string.Format(" {0}", paymentString);
			}

			string typeString = DataHelper.ToString(manualPayRow[NAME_FIELD]);
			if (typeString != null)
				return string.Format("{0} ({1}){2}{3}",
					CommonFunctions.Translate(manualPayRow[TYPE_FIELD]), typeString, paymentString, minsString);
			
			return string.Format("{0}{1}{2}",
				CommonFunctions.Translate(manualPayRow[TYPE_FIELD]), paymentString, minsString);
		}

		/// <summary>
		/// Other is passed as the fallback for a TYPE that does not map to the enum.
		/// </summary>
		public static ManualPayPeriodTypes GetType(DataRow manualPayRow)
		{
			return (ManualPayPeriodTypes)DataHelper.ToEnum(manualPayRow[TYPE_FIELD], typeof(ManualPayPeriodTypes), ManualPayPeriodTypes.Other);
		}

		public static bool HasHours(DataRow manualPayRow)
		{
			return (manualPayRow[MINUTES_FIELD] != DBNull.Value);
		}

		public static TimeSpan GetHours(DataRow manualPayRow)
		{
			if (HasHours(manualPayRow))
			{
				int mins = (int)manualPayRow[MINUTES_FIELD];
				return TimeSpan.FromMinutes(mins);
			}

			return TimeSpan.Zero;
		}

		/// <summary>
		/// "%" is checked first, so "+10%" counts as Index and not Fixed.
		/// </summary>
		public static PayTariffType GetTariffType(DataRow manualPayRow)
		{
			string paymentString = DataHelper.ToString(manualPayRow[PAYMENT_FIELD], string.Empty);

			if (paymentString.EndsWith("%"))
				return PayTariffType.Index;
			else if (paymentString.StartsWith("+"))
				return PayTariffType.Fixed;
			else
				return PayTariffType.OtherSum;
		}

		/// <summary>
		/// Parsing uses the invariant culture, so a decimal point is expected. "+10%" becomes 10
		/// and then 0.1, "+25" gives 25 and "200" gives 200; text that is not numeric throws
		/// FormatException.
		/// </summary>
		public static double GetTariff(DataRow manualPayRow)
		{
			string paymentString = DataHelper.ToString(manualPayRow[PAYMENT_FIELD]);

			if (paymentString == null)
				return 0;

			if (paymentString.StartsWith("+"))
				paymentString = paymentString.Substring(1);

			if (paymentString.EndsWith("%"))
			{
				paymentString = paymentString.Substring(0, paymentString.Length - 1);
				double tariff = double.Parse(paymentString, System.Globalization.NumberFormatInfo.InvariantInfo);
				return tariff / 100;
			}
			else
				return double.Parse(paymentString, System.Globalization.NumberFormatInfo.InvariantInfo);
		}
		
		/// <summary>
		/// Produces a description such as "Manual_Other_Bonus (+50)". SplitAccountDescString and
		/// the Manual branch of findAccountRows take this same shape apart again.
		/// </summary>
		public static string GetIntShortName(DataRow manualPayRow)
		{
			string paymentString = DataHelper.ToString(manualPayRow[PAYMENT_FIELD]);
			string typeString = DataHelper.ToString(manualPayRow[TYPE_FIELD]);
			string optionalName = DataHelper.ToString(manualPayRow[NAME_FIELD]);

			string intTypeString;
			if (optionalName != null)
				intTypeString = string.Format("Manual_{0}_{1}", typeString, optionalName);
			else
				intTypeString = string.Format("Manual_{0}", typeString);

			if (paymentString != null)
				return string.Format("{0} ({1})", intTypeString, paymentString);
			else
				return intTypeString;
		}

		/// <summary>
		/// Wraps the display text from GetTypeString as "Manual (...)".
		/// </summary>
		internal static string GetShortName(DataRow manualPayRow, string countryCode)
		{
			return string.Format("Manual ({0})", GetTypeString(manualPayRow, countryCode));
		}
	}
}
