/*
 * Defines the absence-reason table as a typed DataTable and gives static helpers that read typed
 * settings from its rows. Rows hold national and English names and codes, and UpdateIntTexts
 * copies one of the two pairs into the INT_* display and search columns for a given country. Views
 * filter rows by system flag or by country code, and a row with no country code forms the Common
 * group. The XML methods write one element per country group, holding reason elements that carry
 * valid-key and alarm-definition data. LoadFromXml reads a reason element back and adds the row
 * before it loads the child data that refers to the row's ID.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for AbsenceReasons.
	/// </summary>
	[DesignerCategory("Code")]
	public class AbsenceReasons : DataTable
	{
		#region Table/Field name constants
		/// <summary>
		/// Name of this table, also passed to DataHelper.GetItemName to name each reason's XML
		/// element.
		/// </summary>
		public const string TABLE_NAME								= "ABSENCE_REASONS";
		/// <summary>
		/// Name given to the grouping table built by BuildAbsenceReasonCountryTable, and the source
		/// of the XML group element name in EncodeAsXml.
		/// </summary>
		public const string TABLE_NAME_COUNTRIES					= "ABSENCE_REASONS_COUNTRIES";
		public const string ID_FIELD								= "ID";
		public const string COUNTRY_CODE_FIELD						= "COUNTRY_CODE";
		public const string NAME_FIELD								= "NAME";
		public const string NAME_EN_FIELD							= "NAME_EN";
		public const string INT_NAME_FIELD							= "INT_NAME"; // internationalized name
		public const string INT_FULL_NAME_FIELD						= "INT_FULL_NAME";
		/// <summary>
		/// Holds the display name followed by the code, before national characters are stripped.
		/// </summary>
		public const string INT_FULL_NAME_NATIONAL_SEARCH_FIELD		= "INT_FULL_NAME_NATIONAL_SEARCH_FIELD";
		/// <summary>
		/// Same text as the national search column, passed through CommonFunctions.NoNationalChars.
		/// </summary>
		public const string INT_FULL_NAME_SEARCH_FIELD				= "INT_FULL_NAME_SEARCH";
		public const string CODE_FIELD								= "CODE";
		public const string CODE_EN_FIELD							= "CODE_EN";
		public const string INT_CODE_FIELD							= "INT_CODE";
		public const string INT_CODE_SEARCH_FIELD					= "INT_CODE_SEARCH";
		public const string TYPE_FIELD								= "TYPE";
		public const string IS_PART_TIME_FIELD						= "IS_PART_TIME";
		public const string IS_WORK_FIELD							= "IS_WORK";
		public const string IS_WORK_COST_FIELD						= "IS_WORK_COST";
		public const string SYSTEM_FIELD							= "SYSTEM";
		public const string PAY_PLAN_FIELD							= "PAY_PLAN";
		public const string PAY_OVER_AGREED_FIELD					= "PAY_OVER_AGREED";
		public const string PAY_OT_FIELD							= "PAY_OT";
		public const string PAY_UT_FIELD							= "PAY_UT";
		public const string PAY_SHIFT_FIELD							= "PAY_SHIFT";
		public const string PAY_OVERLAPPING_REG_TIME_FIELD			= "PAY_OVERLAPPING_REG_TIME";
		public const string REMOVE_TB_FIELD							= "REMOVE_TB";
		public const string COUNT_WORKDAYS_FIELD					= "COUNT_WORKDAYS";
		public const string COUNT_PREV_EVENT_DAYS_FIELD				= "COUNT_PREV_EVENT_DAYS";
		public const string HIDE_IN_REPORTS_FIELD					= "HIDE_IN_REPORTS";
		public const string EXCLUDE_HOLIDAYS_FIELD					= "EXCLUDE_HOLIDAYS";
		public const string PERIOD_TYPE_FIELD						= "PERIOD_TYPE";
		public const string PERIOD_START_TYPE_FIELD					= "PERIOD_START_TYPE";
		public const string PERIOD_START_MONTH_FIELD				= "PERIOD_START_MONTH";
		public const string PERIOD_START_DAY_FIELD					= "PERIOD_START_DAY";
		public const string DAY_COUNT_RULE_FIELD					= "DAY_COUNT_RULE";
		public const string MAX_DAYS_PER_ABSENCE_FIELD				= "MAX_DAYS_PER_ABSENCE";
		public const string MAX_ABSENCES_FIELD						= "MAX_ABSENCES";
		public const string FIRST_PERIOD_THRESHOLD_FIELD			= "FIRST_PERIOD_THRESHOLD";
		public const string FIRST_PERIOD_MIN_DAYS_FIELD				= "FIRST_PERIOD_MIN_DAYS";
		public const string DAY_DEF_AREA_FIELD						= "DAY_DEF_AREA";
		public const string MAX_TRANSFER_DAYS_FIELD					= "MAX_TRANSFER_DAYS";
		public const string MAX_TOTAL_TRANSFER_DAYS_FIELD			= "MAX_TOTAL_TRANSFER_DAYS";
		public const string MAX_TRANSFER_PERIODS_FIELD				= "MAX_TRANSFER_PERIODS";
		public const string MIN_CONT_DAYS_FIELD						= "MIN_CONT_DAYS";
		public const string CHILD_AGE_FIELD							= "CHILD_AGE";
		public const string CHILD_ILL_AGE_FIELD						= "CHILD_ILL_AGE";
		public const string CHILD_ILL_EXTRA_DAYS_FIELD				= "CHILD_ILL_EXTRA_DAYS";
		public const string SINGLE_PARENT_MULTIPLY_BY_FIELD			= "SINGLE_PARENT_MULTIPLY_BY";
		public const string VALID_PERIODS_FIELD						= "VALID_PERIODS";
		public const string VALID_PERIOD_TYPE_FIELD					= "VALID_PERIOD_TYPE";
		public const string VALID_MAX_EVENTS_FIELD					= "VALID_MAX_EVENTS";
		public const string DAY_COUNT_FIELD							= "DAY_COUNT";
		public const string HOUR_COUNT_FIELD						= "HOUR_COUNT";
		public const string ABSENCE_COUNT_FIELD						= "ABSENCE_COUNT";
		#endregion

		/// <summary>
		/// The constructor builds the schema, so every instance has every column before any row is
		/// added or read from XML.
		/// </summary>
		public AbsenceReasons()
		{
			buildTable();
		}

		#region Build Table
		private void buildTable()
		{
			this.TableName							= TABLE_NAME;
			// ID auto-increments from 1 and is the primary key, which lets Rows.Find(reasonID)
			// work in the getters below; NewRow hands out the next ID before the row is added.
			DataColumn ID							= this.Columns.Add(ID_FIELD, typeof(int));
			ID.AllowDBNull							= false;
			ID.AutoIncrement = true;
			ID.AutoIncrementSeed = 1;
			this.PrimaryKey							= new DataColumn[] { ID };
			this.Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			// NAME, NAME_EN, CODE and CODE_EN reject DBNull because UpdateIntTexts casts them
			// straight to string.
			this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(NAME_EN_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(INT_NAME_FIELD, typeof(string));
			this.Columns.Add(INT_FULL_NAME_FIELD, typeof(string));
			this.Columns.Add(INT_FULL_NAME_NATIONAL_SEARCH_FIELD, typeof(string));
			this.Columns.Add(INT_FULL_NAME_SEARCH_FIELD, typeof(string));
			this.Columns.Add(CODE_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(CODE_EN_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(INT_CODE_FIELD, typeof(string));
			this.Columns.Add(INT_CODE_SEARCH_FIELD, typeof(string));
			this.Columns.Add(TYPE_FIELD, typeof(int));
			// The bool and int flags allow DBNull, and the static readers below give each one its
			// own fallback when the value is missing.
			this.Columns.Add(IS_PART_TIME_FIELD, typeof(bool));
			this.Columns.Add(IS_WORK_FIELD, typeof(bool));
			this.Columns.Add(IS_WORK_COST_FIELD, typeof(bool));
			this.Columns.Add(SYSTEM_FIELD, typeof(bool));
			this.Columns.Add(PAY_PLAN_FIELD, typeof(string));
			this.Columns.Add(PAY_OVER_AGREED_FIELD, typeof(bool));
			this.Columns.Add(PAY_OT_FIELD, typeof(bool));
			this.Columns.Add(PAY_UT_FIELD, typeof(bool));
			this.Columns.Add(PAY_SHIFT_FIELD, typeof(bool));
			this.Columns.Add(PAY_OVERLAPPING_REG_TIME_FIELD, typeof(bool));
			this.Columns.Add(REMOVE_TB_FIELD, typeof(bool));
			this.Columns.Add(COUNT_WORKDAYS_FIELD, typeof(bool));
			// Stored as a nullable int; ShouldCountPrevEvents only checks whether any value is
			// present.
			this.Columns.Add(COUNT_PREV_EVENT_DAYS_FIELD, typeof(int));
			this.Columns.Add(HIDE_IN_REPORTS_FIELD, typeof(bool));
			this.Columns.Add(EXCLUDE_HOLIDAYS_FIELD, typeof(bool));
			this.Columns.Add(PERIOD_TYPE_FIELD, typeof(string));
			this.Columns.Add(PERIOD_START_TYPE_FIELD, typeof(string));
			this.Columns.Add(PERIOD_START_MONTH_FIELD, typeof(int));
			this.Columns.Add(PERIOD_START_DAY_FIELD, typeof(int));
			this.Columns.Add(DAY_COUNT_RULE_FIELD, typeof(string));
			this.Columns.Add(MAX_DAYS_PER_ABSENCE_FIELD, typeof(int));
			this.Columns.Add(MAX_ABSENCES_FIELD, typeof(int));
			this.Columns.Add(FIRST_PERIOD_THRESHOLD_FIELD, typeof(int));
			this.Columns.Add(FIRST_PERIOD_MIN_DAYS_FIELD, typeof(int));
			this.Columns.Add(DAY_DEF_AREA_FIELD, typeof(string));
			this.Columns.Add(MAX_TRANSFER_DAYS_FIELD, typeof(int));
			this.Columns.Add(MAX_TOTAL_TRANSFER_DAYS_FIELD, typeof(int));
			this.Columns.Add(MAX_TRANSFER_PERIODS_FIELD, typeof(int));
			this.Columns.Add(MIN_CONT_DAYS_FIELD, typeof(int));
			this.Columns.Add(CHILD_AGE_FIELD, typeof(int));
			this.Columns.Add(CHILD_ILL_AGE_FIELD, typeof(int));
			this.Columns.Add(CHILD_ILL_EXTRA_DAYS_FIELD, typeof(int));
			this.Columns.Add(SINGLE_PARENT_MULTIPLY_BY_FIELD, typeof(int));
			this.Columns.Add(VALID_PERIODS_FIELD, typeof(int));
			this.Columns.Add(VALID_PERIOD_TYPE_FIELD, typeof(string));
			this.Columns.Add(VALID_MAX_EVENTS_FIELD, typeof(int));
			this.Columns.Add(DAY_COUNT_FIELD, typeof(int));
			this.Columns.Add(HOUR_COUNT_FIELD, typeof(double));
			this.Columns.Add(ABSENCE_COUNT_FIELD, typeof(int));
		}
		#endregion

		#region Views

		#region NonSystemView
		/// <summary>
		/// Created on the first call to GetNonSystemView and reused afterwards; as a DataView it
		/// keeps tracking changes to the table's rows.
		/// </summary>
		private DataView nonSystemView;

		/// <summary>
		/// Returns rows whose SYSTEM flag is unset or false, e.g. the filter text "SYSTEM Is Null
		/// OR SYSTEM = false".
		/// </summary>
		public DataView GetNonSystemView()
		{
			if(nonSystemView == null)
			{
				nonSystemView						= new DataView(this);
				nonSystemView.RowFilter				= GetNonSystemRowFilter();
			}
			return nonSystemView;
		}

		/// <summary>
		/// Static so the same filter text can be applied to other views or selects over this
		/// schema.
		/// </summary>
		public static string GetNonSystemRowFilter()
		{
			return string.Format("{0} Is Null OR {0} = false", SYSTEM_FIELD);
		}
		#endregion

		#region CountryView
		/// <summary>
		/// Cached view of the Common rows, the ones with a null COUNTRY_CODE, built lazily by
		/// GetDefaultCountryView.
		/// </summary>
		private DataView defaultCountryView;

		/// <summary>
		/// Default country code is "Common"
		/// </summary>
		/// <param name="countryCode"></param>
		/// <returns></returns>
		public DataView GetCountryView(string countryCode)
		{
			//First see if there is a specific AbsenceReason for the country
			DataView countryView				= new DataView(this);
			// A new, uncached view is built on every call, because the filter depends on the
			// argument.
			countryView.RowFilter				= GetCountryRowFilter(countryCode);

			//Otherwice default to Common
			if(countryView.Count > 0)
			{
				// When at least one row carries this country code, only those rows are returned,
				// and Common rows are not merged in.
				return countryView;
			}
			else
			{
				// With no match for the code, the shared Common view is returned; callers get the
				// cached instance, so changing its filter affects every later caller.
				return GetDefaultCountryView();
			}
		}

		/// <summary>
		/// Builds an equality filter by quoting the code, e.g. "SE" gives "COUNTRY_CODE = 'SE'".
		/// </summary>
		public static string GetCountryRowFilter(string countryCode)
		{
			return string.Format("{0} = '{1}'", COUNTRY_CODE_FIELD, countryCode);
		}

		public DataView GetDefaultCountryView()
		{
			if(defaultCountryView == null)
			{
				defaultCountryView					= new DataView(this);
				defaultCountryView.RowFilter		= GetDefaultCountryRowFilter();
			}
			return defaultCountryView;
		}

		public static string GetDefaultCountryRowFilter()
		{
			// Matches rows with no country code, which make up the Common group.
			return string.Format("{0} Is Null", COUNTRY_CODE_FIELD);
		}

		#endregion

		#endregion

		#region Getting
		/// <summary>
		/// Updates texts in country specific language
		/// When initializing, this method is also used to clone the whole table
		/// for the running country. In that case this method needs to be called 
		/// separately on each element in the table.
		/// </summary>
		/// <param name="countryCode"></param>
		public void UpdateIntTexts(string countryCode)
		{
			// Deleted rows are skipped because reading their current values from the indexer
			// throws.
			foreach(DataRow absenceReasonRow in this.Rows)
			{
				if(absenceReasonRow.RowState != DataRowState.Deleted)
					UpdateIntTexts(absenceReasonRow, countryCode);
			}
		}

		/// <summary>
		/// Updates texts in country specific language.
		/// Needs to be called separately for each element in table.
		/// </summary>
		/// <param name="absenceReasonRow"></param>
		/// <param name="countryCode"></param>
		public static void UpdateIntTexts(DataRow absenceReasonRow, string countryCode)
		{
			// The row's country code decides which language pair is copied into the INT_* columns.
			string rowCountryCode				= DataHelper.ToString(absenceReasonRow[COUNTRY_CODE_FIELD]);

			// A row whose own country code equals countryCode shows its national NAME and CODE;
			// any other row falls to the English pair below.
			if(rowCountryCode == countryCode)
			{
				string name						= (string)absenceReasonRow[NAME_FIELD];
				string code						= (string)absenceReasonRow[CODE_FIELD];
				// With country "SE", name "Sick" and code "S", fullname is "SE : Sick" and the
				// national search text is "SE : Sick S"; with a null country code the prefix is
				// left out.
				string fullname					= string.Format("{0}{1}", rowCountryCode == null ? string.Empty : rowCountryCode + " : ", name);
				absenceReasonRow[INT_FULL_NAME_FIELD] = fullname;
				string fullNameNational			= string.Format("{0} {1}", fullname, code);
				absenceReasonRow[INT_FULL_NAME_NATIONAL_SEARCH_FIELD] = fullNameNational;
				// The search columns hold the same text with national characters removed, so
				// searches can match input typed without them.
				absenceReasonRow[INT_FULL_NAME_SEARCH_FIELD] = CommonFunctions.NoNationalChars(fullNameNational);
				absenceReasonRow[INT_NAME_FIELD] = name;
				absenceReasonRow[INT_CODE_FIELD] = code;
				absenceReasonRow[INT_CODE_SEARCH_FIELD] = CommonFunctions.NoNationalChars(code);
			}
			else
			{
				// Same derivation as the branch above, but built from NAME_EN and CODE_EN.
				string name						= (string)absenceReasonRow[NAME_EN_FIELD];
				string code						= (string)absenceReasonRow[CODE_EN_FIELD];
				string fullname					= string.Format("{0}{1}", rowCountryCode == null ? string.Empty : rowCountryCode + " : ", name);
				absenceReasonRow[INT_FULL_NAME_FIELD] = fullname;
				string fullNameNational			= string.Format("{0} {1}", fullname, code);
				absenceReasonRow[INT_FULL_NAME_NATIONAL_SEARCH_FIELD] = fullNameNational;
				absenceReasonRow[INT_FULL_NAME_SEARCH_FIELD] = CommonFunctions.NoNationalChars(fullNameNational);
				absenceReasonRow[INT_NAME_FIELD] = name;
				absenceReasonRow[INT_CODE_FIELD] = code;
				absenceReasonRow[INT_CODE_SEARCH_FIELD] = CommonFunctions.NoNationalChars(code);
			}
		}

		/// <summary>
		/// Runs the same per-row update as UpdateIntTexts, skipping deleted rows.
		/// </summary>
		public void CloneTexts(string countryCode)
		{
			foreach(DataRow absenceReasonRow in this.Rows)
			{
				if(absenceReasonRow.RowState != DataRowState.Deleted)
					UpdateIntTexts(absenceReasonRow, countryCode);
			}
		}

		public string GetAbsenceReasonText(int reasonID)
		{
			// The ID must exist: Rows.Find returns null for an unknown key, and the static
			// overload then indexes that null row.
			DataRow reasonRow					= this.Rows.Find(reasonID);
			return GetAbsenceReasonText(reasonRow);
		}

		public static string GetAbsenceReasonText(DataRow reasonRow)
		{
			// Reads INT_NAME, so it returns the translated text only after UpdateIntTexts has
			// filled that column.
			return DataHelper.ToString(reasonRow[INT_NAME_FIELD]);
		}

		public string GetAbsenceReasonFullName(int reasonID)
		{
			DataRow reasonRow					= this.Rows.Find(reasonID);
			// Cast without a DBNull check, so the row must already have its INT_* texts filled.
			return (string)reasonRow[INT_FULL_NAME_FIELD];
		}


		public string GetAbsenceReasonName(int reasonID)
		{
			DataRow reasonRow					= this.Rows.Find(reasonID);
			// Returns the national name as stored, whatever the running country.
			return (string)reasonRow[NAME_FIELD];
		}

		public string GetAbsenceReasonSearchText(int reasonID)
		{
			DataRow reasonRow					= this.Rows.Find(reasonID);
			return (string)reasonRow[INT_FULL_NAME_SEARCH_FIELD];
		}

		public static AbsencePayPlan GetAbsencePayPlan(DataRow absenceReasonRow)
		{
			// Missing pay-plan text is passed on as null.
			string payPlanText					= DataHelper.ToString(absenceReasonRow[PAY_PLAN_FIELD], null);
			// Pay-over-agreed falls back to true, unlike the other flags.
			bool payOverAgreed					= DataHelper.ToBool(absenceReasonRow[PAY_OVER_AGREED_FIELD], true);
			// Overtime, undertime and shift pay are read only when pay-over-agreed is true; e.g.
			// PAY_OVER_AGREED false with PAY_OT true still yields payOT false.
			bool payOT							= payOverAgreed? DataHelper.ToBool(absenceReasonRow[PAY_OT_FIELD], false) : false;
			bool payUT							= payOverAgreed? DataHelper.ToBool(absenceReasonRow[PAY_UT_FIELD], false) : false;
			bool payShift						= payOverAgreed ? DataHelper.ToBool(absenceReasonRow[PAY_SHIFT_FIELD], false) : false; ;
			// These flags are read whatever pay-over-agreed holds.
			bool payOverlappingRegTime			= DataHelper.ToBool(absenceReasonRow[PAY_OVERLAPPING_REG_TIME_FIELD], false);
			bool countWorkDays					= DataHelper.ToBool(absenceReasonRow[COUNT_WORKDAYS_FIELD], false);
			bool excludeHolidays				= DataHelper.ToBool(absenceReasonRow[EXCLUDE_HOLIDAYS_FIELD], false);
			return new AbsencePayPlan(payPlanText, 
								   payOverAgreed, 
								   payOT, 
								   payUT, 
								   payShift,
								   payOverlappingRegTime,
								   countWorkDays,
								   excludeHolidays);
		}

		public AbsencePayPlan GetAbsencePayPlan(int reasonID)
		{
			// Same precondition as the other ID lookups: the reason must exist in the table.
			DataRow absenceReasonRow			= this.Rows.Find(reasonID);
			return GetAbsencePayPlan(absenceReasonRow);
		}

		public static AbsenceType GetReasonType(DataRow reason)
		{
			// Reads the stored TYPE value as an AbsenceType, falling back to AbsenceType.Other.
			return (AbsenceType)DataHelper.ToEnum(reason[TYPE_FIELD], typeof(AbsenceType), AbsenceType.Other);
		}

		public static AbsencePeriodType GetReasonPeriodType(DataRow reason)
		{
			// Period, start and validation-period types are stored as strings and fall back to
			// Unknown.
			return (AbsencePeriodType)DataHelper.ToEnum(reason[PERIOD_TYPE_FIELD], typeof(AbsencePeriodType), AbsencePeriodType.Unknown);
		}

		public static AbsencePeriodStartType GetReasonPeriodStartType(DataRow reason)
		{
			return (AbsencePeriodStartType)DataHelper.ToEnum(reason[PERIOD_START_TYPE_FIELD], typeof(AbsencePeriodStartType), AbsencePeriodStartType.Unknown);
		}

		public static AbsenceValidationPeriodType GetReasonValidPeriodType(DataRow reason)
		{
			return (AbsenceValidationPeriodType)DataHelper.ToEnum(reason[VALID_PERIOD_TYPE_FIELD], typeof(AbsenceValidationPeriodType), AbsenceValidationPeriodType.Unknown);
		}

		public static bool IsWorkRow(DataRow absenceReasonRow)
		{
			// Work flag falls back to false when unset.
			return DataHelper.ToBool(absenceReasonRow[IS_WORK_FIELD], false);
		}

		public static bool IsWorkCostRow(DataRow absenceReasonRow)
		{
			// The work-cost flag falls back to true, so an unset value counts as a cost.
			return DataHelper.ToBool(absenceReasonRow[IS_WORK_COST_FIELD], true);
		}

		public static bool ShouldRemoveTB(DataRow absenceReasonRow)
		{
			return DataHelper.ToBool(absenceReasonRow[REMOVE_TB_FIELD], false);
		}

		public static bool ShouldHideInReports(DataRow absenceReasonRow)
		{
			return DataHelper.ToBool(absenceReasonRow[HIDE_IN_REPORTS_FIELD], false);
		}

		public static bool ShouldExcludeHolidays(DataRow absenceReasonRow)
		{
			return DataHelper.ToBool(absenceReasonRow[EXCLUDE_HOLIDAYS_FIELD], false);
		}

		/// <summary>
		/// Compares name case-insensitively with the invariant culture against the national name,
		/// INT_NAME and INT_FULL_NAME, and returns the first matching row in table order.
		/// </summary>
		public bool FindByReasonName(string name, out int absenceReasonID)
		{
			foreach(DataRow reasonRow in this.Rows)
			{
				if(name.Equals((string)reasonRow[NAME_FIELD], StringComparison.InvariantCultureIgnoreCase)
					|| name.Equals((string)reasonRow[INT_NAME_FIELD], StringComparison.InvariantCultureIgnoreCase)
					|| name.Equals((string)reasonRow[INT_FULL_NAME_FIELD], StringComparison.InvariantCultureIgnoreCase))
				{
					absenceReasonID				= (int)reasonRow[ID_FIELD];
					return true;
				}
			}
			// When nothing matches, the out value is -1 and the method returns false.
			absenceReasonID						= -1;
			return false;
		}
		#endregion

		#region XML import/export methods

		/// <summary>
		/// Writes one country group element: the group row supplies code and display name, and each
		/// reason in that group is written as a child element.
		/// </summary>
		public static void EncodeAsXml(DataRow absenceReasonCountryRow,
			AbsenceReasons absenceReasons, 
			AbsenceAlarmDefs absenceAlarmDefs,
			AbsenceReasonValidKeys absenceReasonValidKeys,
			ref XmlWriter xmlWriter)
		{
			//Retreive the country code
			string countryCode					= (string)absenceReasonCountryRow[COUNTRY_CODE_FIELD];
			// "Common" marks the group for rows with no country code, so its element is written
			// without a COUNTRY_CODE attribute.
			string countryName					= (string)absenceReasonCountryRow[NAME_FIELD];

			//Create a new section for AbsenceReason attributes
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME_COUNTRIES));
			if(countryCode != "Common")
			{
				xmlWriter.WriteAttributeString(COUNTRY_CODE_FIELD, countryCode);
			}
			xmlWriter.WriteAttributeString(NAME_FIELD, countryName);

			//Read the country specific data first and
			//then read the common data.
			DataView absenceReasonView			= absenceReasons.GetCountryView(countryCode);
			// The rows come from GetCountryView, so a group is either that country's reasons or,
			// when it has none, the Common reasons.
			foreach(DataRowView r in absenceReasonView)
			{
				EncodeAsXml(r.Row, absenceAlarmDefs, absenceReasonValidKeys, ref xmlWriter);
			}

			// Closes the group element opened at the start of this method.
			xmlWriter.WriteEndElement(); // AbsenceReasons
		}

		/// <summary>
		/// Writes one reason element: the row's columns, then the valid-keys attribute, then one
		/// child element per alarm definition for the reason.
		/// </summary>
		public static void EncodeAsXml(
			DataRow row,
			AbsenceAlarmDefs absenceAlarmDefs,
			AbsenceReasonValidKeys absenceReasonValidKeys,
			ref XmlWriter xmlWriter)
		{
			// The element is named from TABLE_NAME through DataHelper.GetItemName, and the
			// DataHelper.WriteXml* calls below write this row's column values under the column
			// names.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, NAME_EN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, CODE_FIELD, ref xmlWriter);
			// The order of these writes matches the read order in LoadFromXml field for field.
			DataHelper.WriteXmlString(row, CODE_EN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, IS_PART_TIME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, IS_WORK_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, IS_WORK_COST_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, SYSTEM_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PAY_PLAN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, PAY_OVER_AGREED_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, PAY_OT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, PAY_UT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, PAY_SHIFT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, REMOVE_TB_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, COUNT_WORKDAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, COUNT_PREV_EVENT_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, HIDE_IN_REPORTS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, EXCLUDE_HOLIDAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PERIOD_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PERIOD_START_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, PERIOD_START_MONTH_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, PERIOD_START_DAY_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DAY_COUNT_RULE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MAX_DAYS_PER_ABSENCE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MAX_ABSENCES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, FIRST_PERIOD_THRESHOLD_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, FIRST_PERIOD_MIN_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DAY_DEF_AREA_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MAX_TRANSFER_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MAX_TOTAL_TRANSFER_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MAX_TRANSFER_PERIODS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, MIN_CONT_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, CHILD_AGE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, CHILD_ILL_AGE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, CHILD_ILL_EXTRA_DAYS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, SINGLE_PARENT_MULTIPLY_BY_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, VALID_PERIODS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, VALID_PERIOD_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, VALID_MAX_EVENTS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, DAY_COUNT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDouble(row, HOUR_COUNT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, ABSENCE_COUNT_FIELD, ref xmlWriter);
		
			//Write absence reason validity element
			int reasonID						= (int)row[ID_FIELD];
			// Looks up the valid-key text for this reason ID.
			string validKeysString				= absenceReasonValidKeys.GetReasonValidKeyString(reasonID);

			// Must be written before the alarm definitions, because XmlWriter refuses attributes
			// once child content has started; LoadFromXml reads it under the literal name
			// ABSENCE_REASON_VALID_KEYS, so that name and this table name must stay equal for a
			// round trip.
			xmlWriter.WriteAttributeString(absenceReasonValidKeys.TableName, validKeysString);
		

			//Write all alarmdefs used for this absence reason
			DataRow[] alarmDefRows				= absenceAlarmDefs.GetReasonRows(reasonID);
			// Each alarm definition tied to this reason becomes a child element written by
			// AbsenceAlarmDefs.
			foreach(DataRow alarmDefRow in alarmDefRows)
			{
				AbsenceAlarmDefs.EncodeAsXml(alarmDefRow, ref xmlWriter);
			}

			// Closes the reason element; every child must be written before this point.
			xmlWriter.WriteEndElement(); // AbsenceReason
		}

		/// <summary>
		/// Builds one row from a reason element, adds it, fills its INT_* texts for the running
		/// culture, and then loads the valid keys and alarm definitions keyed by its ID.
		/// </summary>
		public void LoadFromXml(
			XmlNode node,
			string countryCode,
			ref AbsenceAlarmDefs absenceAlarmDefs,
			ref AbsenceReasonValidKeys absenceReasonValidKeys)
		{
			// Create row
			DataRow absenceReasonRow			= this.NewRow();

			// A null countryCode leaves the column as DBNull, placing the row in the Common group.
			if(countryCode != null)
			{
				absenceReasonRow[COUNTRY_CODE_FIELD] = countryCode;
			}

			// Now read the row data
			DataHelper.ReadXmlString(node, NAME_FIELD, ref absenceReasonRow);
			// The reads follow the same column list as EncodeAsXml, so a field added to one method
			// must be added to the other.
			DataHelper.ReadXmlString(node, NAME_EN_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, CODE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, CODE_EN_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, TYPE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, IS_PART_TIME_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, IS_WORK_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, IS_WORK_COST_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, SYSTEM_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, PAY_PLAN_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, PAY_OVER_AGREED_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, PAY_OT_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, PAY_UT_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, PAY_SHIFT_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, REMOVE_TB_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, COUNT_WORKDAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, COUNT_PREV_EVENT_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, HIDE_IN_REPORTS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlBool(node, EXCLUDE_HOLIDAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, PERIOD_TYPE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, PERIOD_START_TYPE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, PERIOD_START_MONTH_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, PERIOD_START_DAY_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, DAY_COUNT_RULE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MAX_DAYS_PER_ABSENCE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MAX_ABSENCES_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, FIRST_PERIOD_THRESHOLD_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, FIRST_PERIOD_MIN_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, DAY_DEF_AREA_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MAX_TRANSFER_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MAX_TOTAL_TRANSFER_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MAX_TRANSFER_PERIODS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, MIN_CONT_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, CHILD_AGE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, CHILD_ILL_AGE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, CHILD_ILL_EXTRA_DAYS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, SINGLE_PARENT_MULTIPLY_BY_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, VALID_PERIODS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlString(node, VALID_PERIOD_TYPE_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, VALID_MAX_EVENTS_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, DAY_COUNT_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlDouble(node, HOUR_COUNT_FIELD, ref absenceReasonRow);
			DataHelper.ReadXmlInt(node, ABSENCE_COUNT_FIELD, ref absenceReasonRow);

			// The ID was assigned by NewRow through auto-increment and is taken here so the child
			// data can refer to it.
			int reasonID						= (int)absenceReasonRow[ID_FIELD];

			//
			// This row now must be added first to the table because the 
			// alarm row is dependant on the row in the table maintaining
			// the identity row (a temporary id value is put there until
			// the actual table row is added.
			//
			this.Rows.Add(absenceReasonRow);

			// Update translated texts
			UpdateIntTexts(absenceReasonRow, CommonFunctions.GetRunningCultureCountryCode());

			// Now read the child rows
			if(node.Attributes["ABSENCE_REASON_VALID_KEYS"] != null)
			{
				// The attribute holds the valid-key string for this reason, handed to
				// AbsenceReasonValidKeys with the new ID and this table.
				string validKeyString			= node.Attributes["ABSENCE_REASON_VALID_KEYS"].Value;
				absenceReasonValidKeys.LoadFromReasonValidKeyString(reasonID, validKeyString, this);
			}
			foreach(XmlNode childNode in node.ChildNodes)
			{
				// Each child node is handed to AbsenceAlarmDefs as an alarm definition for this
				// reason.
				absenceAlarmDefs.LoadFromXml(childNode, reasonID);
			}
		}


		/// <summary>
		/// Builds one entry per distinct country code among live rows, with Common standing in for
		/// rows that have no code; this is the group list that the country EncodeAsXml walks.
		/// </summary>
		public Countries BuildAbsenceReasonCountryTable(Countries countries)
		{
			Countries absenceReasonCountries	= new Countries();
			// Rows.Find below needs the Countries table to have a primary key on the code column.
			absenceReasonCountries.TableName	= TABLE_NAME_COUNTRIES;

			string countryCode;
			string intName;
			DataRow countryRow;
			foreach(DataRow absenceReasonRow in this.Rows)
			{
				// Don't add deleted rows
				if(absenceReasonRow.RowState == DataRowState.Deleted)
				{
					// Deleted rows are skipped both because their values can't be read and so that
					// a group isn't listed once all of its reasons are removed.
					continue;
				}

				// Retreive the country code
				countryCode					= DataHelper.ToString(absenceReasonRow[COUNTRY_CODE_FIELD], "Common");
				
				// Only the first row of each code adds an entry; e.g. rows with codes SE, null, SE
				// give two entries, SE and Common.
				if(absenceReasonCountries.Rows.Find(countryCode) == null)
				{
					// Checks the raw column rather than countryCode, because countryCode has
					// already been replaced by "Common" for null values.
					if(absenceReasonRow[COUNTRY_CODE_FIELD] != DBNull.Value)
					{
						// Retrieve the internationalized name of the country
						countryRow					= countries.Rows.Find(countryCode);
						// The display name comes from INT_NAME of the matching row in the
						// countries table passed in, so that code must be present there.
						intName						= (string)countryRow[INT_NAME_FIELD];
					}
					else
					{
						// The Common group's display name comes from the resource string
						// CommonGroup.
						intName						= Resources.GetString("CommonGroup");
					}
					// Values are given in column order: the code first, then the display name.
					absenceReasonCountries.Rows.Add(new object[]{countryCode, intName});
				}
			}
			// A new table is returned; this table's rows are left unchanged.
			return absenceReasonCountries;
		}

		#endregion

		#region Helper methods

		public static bool ShouldCountPrevEvents(DataRow absenceReasonRow)
		{
			// True whenever any value is stored, including 0; only DBNull turns counting off.
			return absenceReasonRow[COUNT_PREV_EVENT_DAYS_FIELD] != DBNull.Value;
		}

		#endregion

	}
}
