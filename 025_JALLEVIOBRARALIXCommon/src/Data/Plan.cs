/*
 * Holds a personnel work plan for one date range as a DataTable: fixed employee and department
 * columns, plus one string column per day named with DATE_FIELD_FORMAT that holds that day's time
 * string. The dated constructor builds the schema. Static helpers copy employee data between plan
 * rows and EmployeeRecord objects. Instance methods find rows by employee and department and
 * rewrite day cells for holidays and absences through TimeStringCol. The stored StartDate and
 * EndDate drive the day loops in ClearAbsences and GetJoinedEmployeeRow, so they must lie within
 * the columns built for the table.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	///    Represents one in-memory table of data in the personnel scheduling database.
	/// </summary>
	[DesignerCategory("Code")]
	public class Plan : DataTable
	{
		/// <summary>
		/// Every method that reads or writes a day cell formats its date with this pattern, so
		/// changing it would make existing day columns impossible to find.
		/// </summary>
		public const string DATE_FIELD_FORMAT = "yyyy-MM-dd";

		public const string TABLE_NAME = "Work_Plan";
		public const string PLAN_ID_FIELD = "PLAN_ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string TABLE_NR_FIELD = "TABLE_NR";
		public const string CARD_ID_FIELD = "CARD_ID";
		public const string SALARY_NR_FIELD = "SALARY_NR";
		public const string EMPLOYEE_NAME_FIELD = "EMPLOYEE_NAME";
		public const string EMPLOYEE_BIRTH_DATE_FIELD = "EMPLOYEE_BIRTH_DATE";
		public const string EMPLOYEE_START_DATE_FIELD = "EMPLOYEE_START_DATE";
		public const string EMPLOYEE_END_DATE_FIELD = "EMPLOYEE_END_DATE";
		public const string EMPLOYEE_MUNICIPALITY_ID_FIELD = "EMPLOYEE_MUNICIPALITY_ID";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string POSITION_ID_FIELD = "POSITION_ID";
		public const string POSITION_FIELD = "POSITION";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string FROM_AGREEMENT_FIELD = "FROM_AGREEMENT";
		public const string DEP_SORT_FIELD = "DEP_SORT";

		public const string EMPLOYEE_SAL_PERIOD_SET_ID_FIELD = "EMPLOYEE_SAL_PERIOD_SET_ID";
		public const string EMPLOYEE_VALID_RULE_SET_ID_FIELD = "EMPLOYEE_VALID_RULE_SET_ID";

		/// <summary>
		/// Setting these through the properties does not add or remove day columns. Indexing a day
		/// column outside the built range throws.
		/// </summary>
		private DateTime startDate;
		private DateTime endDate;

		public DateTime StartDate
		{
			get
			{
				return startDate;
			}
			set
			{
				startDate = value;
			}
		}

		public DateTime EndDate
		{
			get
			{
				return endDate;
			}
			set
			{
				endDate = value;
			}
		}

		/// <summary>
		/// Leaves the table without a name or columns; only the dated constructor builds the
		/// schema.
		/// </summary>
		public Plan()
			: base()
		{
		}

		public Plan(DateTime startDate, DateTime endDate)
			: this()
		{
			this.startDate = startDate;
			this.endDate = endDate; 
			// Runs after the fields are set, so the day columns and the stored range describe the
			// same period.
			buildTable(startDate, endDate);
		}

		private void buildTable(DateTime startDate, DateTime endDate)
		{
			TableName = TABLE_NAME;

			// Auto-increment from 1 gives each new row a unique primary key without the caller
			// supplying one.
			DataColumn idCol =  Columns.Add(PLAN_ID_FIELD, typeof(int));
			idCol.AllowDBNull = false;
			idCol.AutoIncrement = true;
			idCol.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { idCol };
      
			// EMPLOYEE_ID, EMPLOYEE_NAME and DEP_ID reject DBNull, so a row must have all three
			// set before it can be added.
			DataColumn employeeIDCol = Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
			employeeIDCol.AllowDBNull = false;
			
			Columns.Add(TABLE_NR_FIELD, typeof(int));
			Columns.Add(CARD_ID_FIELD, typeof(string));
			Columns.Add(SALARY_NR_FIELD, typeof(string));

			DataColumn employeeNameCol = Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string));
			employeeNameCol.AllowDBNull = false;

			Columns.Add(EMPLOYEE_BIRTH_DATE_FIELD, typeof(DateTime));
			Columns.Add(EMPLOYEE_START_DATE_FIELD, typeof(DateTime));
			Columns.Add(EMPLOYEE_END_DATE_FIELD, typeof(DateTime));
			Columns.Add(EMPLOYEE_MUNICIPALITY_ID_FIELD, typeof(int));

			DataColumn depIdCol = Columns.Add(DEP_ID_FIELD, typeof(int));
			depIdCol.AllowDBNull = false;

			Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			Columns.Add(POSITION_ID_FIELD, typeof(int));
			Columns.Add(POSITION_FIELD, typeof(string));
			Columns.Add(FROM_AGREEMENT_FIELD, typeof(bool)).DefaultValue = false;
			Columns.Add(DEP_SORT_FIELD, typeof(int));

			Columns.Add(EMPLOYEE_SAL_PERIOD_SET_ID_FIELD, typeof(int));
			Columns.Add(EMPLOYEE_VALID_RULE_SET_ID_FIELD, typeof(int));


			// lägg til kolumner för varje datum i perioden
			for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
			{
				// The range is inclusive: equal start and end give one day column, and an end
				// before the start gives none.
				string dateTextKey = date.ToString(DATE_FIELD_FORMAT);
				Columns.Add(dateTextKey, typeof(string));
			}
		}

		/// <summary>
		/// A -1 in either set ID is stored as DBNull rather than as a number. DEP_ID, DEP_SORT and
		/// the day cells are not touched, so the caller must still set DEP_ID before adding the
		/// row.
		/// </summary>
		public static void FillWithEmployeeData(ref DataRow row, EmployeeRecord employee)
		{
			row[EMPLOYEE_ID_FIELD] = employee.EmployeeID;
			row[TABLE_NR_FIELD] = employee.TableNr;
			row[CARD_ID_FIELD] = employee.CardID;
			row[SALARY_NR_FIELD] = employee.SalaryNr;
			row[EMPLOYEE_NAME_FIELD] = employee.EmployeeName;
			row[COUNTRY_CODE_FIELD] = employee.CountryCode;
			row[POSITION_ID_FIELD] = employee.PositionID;
			row[POSITION_FIELD] = employee.Position;
			row[EMPLOYEE_BIRTH_DATE_FIELD] = employee.BirthDate;
			row[EMPLOYEE_START_DATE_FIELD] = employee.StartDate;
			row[EMPLOYEE_END_DATE_FIELD] = employee.EndDate;
			row[EMPLOYEE_MUNICIPALITY_ID_FIELD] = employee.MunicipalityID;
			row[EMPLOYEE_SAL_PERIOD_SET_ID_FIELD] = (employee.SalaryPeriodSetID != -1 ? (object)employee.SalaryPeriodSetID : DBNull.Value);
			row[EMPLOYEE_VALID_RULE_SET_ID_FIELD] = (employee.ValidRuleSetID != -1 ? (object)employee.ValidRuleSetID : DBNull.Value);
		}

		/// <summary>
		/// Copies the employee columns and DEP_SORT from another plan row. PLAN_ID, DEP_ID,
		/// FROM_AGREEMENT and the day cells are not copied.
		/// </summary>
		public static void FillWithEmployeeData(ref DataRow row, DataRow planRow)
		{
			row[EMPLOYEE_ID_FIELD] = planRow[EMPLOYEE_ID_FIELD];
			row[TABLE_NR_FIELD] = planRow[TABLE_NR_FIELD];
			row[CARD_ID_FIELD] = planRow[CARD_ID_FIELD];
			row[SALARY_NR_FIELD] = planRow[SALARY_NR_FIELD];
			row[EMPLOYEE_NAME_FIELD] = planRow[EMPLOYEE_NAME_FIELD];
			row[COUNTRY_CODE_FIELD] = planRow[COUNTRY_CODE_FIELD];
			row[POSITION_ID_FIELD] = planRow[POSITION_ID_FIELD];
			row[POSITION_FIELD] = planRow[POSITION_FIELD];
			row[EMPLOYEE_BIRTH_DATE_FIELD] = planRow[EMPLOYEE_BIRTH_DATE_FIELD];
			row[EMPLOYEE_START_DATE_FIELD] = planRow[EMPLOYEE_START_DATE_FIELD];
			row[EMPLOYEE_END_DATE_FIELD] = planRow[EMPLOYEE_END_DATE_FIELD];
			row[EMPLOYEE_MUNICIPALITY_ID_FIELD] = planRow[EMPLOYEE_MUNICIPALITY_ID_FIELD];
			row[DEP_SORT_FIELD] = planRow[DEP_SORT_FIELD];
			row[EMPLOYEE_SAL_PERIOD_SET_ID_FIELD] = planRow[EMPLOYEE_SAL_PERIOD_SET_ID_FIELD];
			row[EMPLOYEE_VALID_RULE_SET_ID_FIELD] = planRow[EMPLOYEE_VALID_RULE_SET_ID_FIELD];
		}

		/// <summary>
		/// Fills and returns the same record it is given. EmployeeID, EmployeeName and CountryCode
		/// are cast directly, so a DBNull in any of them throws. Missing values get fallbacks: 0
		/// for TableNr, -1 for the other IDs, MinValue for birth and start dates, and MaxValue for
		/// the end date.
		/// </summary>
		public static EmployeeRecord FillEmployeeData(DataRow planRow, EmployeeRecord employeeRecord)
		{
			employeeRecord.EmployeeID = (int)planRow[EMPLOYEE_ID_FIELD];
			employeeRecord.TableNr =  DataHelper.ToInt(planRow[TABLE_NR_FIELD], 0);
			employeeRecord.CardID = DataHelper.ToString(planRow[CARD_ID_FIELD]);
			employeeRecord.SalaryNr = DataHelper.ToString(planRow[SALARY_NR_FIELD]);
			employeeRecord.EmployeeName = (string)planRow[EMPLOYEE_NAME_FIELD];
			employeeRecord.CountryCode = (string)planRow[COUNTRY_CODE_FIELD];
			employeeRecord.PositionID = DataHelper.ToInt(planRow[POSITION_ID_FIELD], -1);
			employeeRecord.Position = DataHelper.ToString(planRow[POSITION_FIELD]);
			employeeRecord.BirthDate = DataHelper.ToDateTime(planRow[EMPLOYEE_BIRTH_DATE_FIELD], DateTime.MinValue);
			employeeRecord.StartDate = DataHelper.ToDateTime(planRow[EMPLOYEE_START_DATE_FIELD], DateTime.MinValue);
			employeeRecord.EndDate = DataHelper.ToDateTime(planRow[EMPLOYEE_END_DATE_FIELD], DateTime.MaxValue);
			employeeRecord.MunicipalityID = DataHelper.ToInt(planRow[EMPLOYEE_MUNICIPALITY_ID_FIELD], -1);
			employeeRecord.SalaryPeriodSetID = DataHelper.ToInt(planRow[EMPLOYEE_SAL_PERIOD_SET_ID_FIELD], -1);
			employeeRecord.ValidRuleSetID = DataHelper.ToInt(planRow[EMPLOYEE_VALID_RULE_SET_ID_FIELD], -1);

			return employeeRecord;
		}

		/// <summary>
		/// Hides DataTable.Copy, which copies schema and rows but not the private date fields, so
		/// they are set here. A call made through a DataTable reference reaches the base method and
		/// loses the range.
		/// </summary>
		public Plan Copy()
		{
			Plan copyTable = (Plan)base.Copy();
			copyTable.startDate = this.startDate;
			copyTable.endDate = this.endDate;

			return copyTable;
		}

		/// <summary>
		/// Builds a view sorted on employee then department on every call and returns the first
		/// match. An employee can have one row per department.
		/// </summary>
		public bool FindRow(int employeeID, int departmentID, out DataRow planRow)
		{
			DataView tempTable = new DataView(this);
			tempTable.Sort = string.Format("{0}, {1}", EMPLOYEE_ID_FIELD, DEP_ID_FIELD);
			DataRowView[] foundRows = tempTable.FindRows(new object[] { employeeID, departmentID });
			
			if (foundRows.Length > 0)
			{
				planRow = foundRows[0].Row;
				return true;
			}
			else
			{
				planRow = null;
				return false;
			}
		}

		/// <summary>
		/// Matches on employee only. When the employee has rows in several departments, only the
		/// first found row is returned.
		/// </summary>
		public bool FindFirstEmployeeRow(int employeeID, out DataRow planRow)
		{
			DataView tempTable = new DataView(this);
			tempTable.Sort = EMPLOYEE_ID_FIELD;
			DataRowView[] foundRows = tempTable.FindRows(employeeID);

			if (foundRows.Length > 0)
			{
				planRow = foundRows[0].Row;
				return true;
			}
			else
			{
				planRow = null;
				return false;
			}
		}

		/// <summary>
		/// Collects the given day's cell from each of the employee's rows and drops zero or empty
		/// times. The date must be within the table's columns.
		/// </summary>
		public IList<string> GetPlannedTimeStrings(int employeeID, DateTime date)
		{
			IList<string> timeStrings = new List<string>();
			string filter = string.Format("{0} = {1}", EMPLOYEE_ID_FIELD, employeeID);
			DataRow[] matchedRows = Select(filter);
			string dateField = date.ToString(DATE_FIELD_FORMAT);

			foreach (DataRow planRow in matchedRows)
			{
				string timeString = DataHelper.ToString(planRow[dateField]);
				if (!CommonFunctions.IsZeroTimeString(timeString))
				{
					timeStrings.Add(timeString);
				}
			}

			return timeStrings;
		}

		/// <summary>
		/// The range comes from the arguments, not the stored fields. A day without a column is
		/// skipped by the Contains check, so a wider range is harmless.
		/// </summary>
		public void ClearHolidays(DateTime startDate, DateTime endDate, Hashtable holidayCells)
		{
			foreach (DataRow planRow in this.Rows)
			{
				// A DBNull country code makes this cast throw.
				string countryCode = (string)planRow[COUNTRY_CODE_FIELD];
				DataRow holidayRow = null;
				for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
				{
					string fieldName = date.ToString(Plan.DATE_FIELD_FORMAT);
					if (isHoliday(holidayCells, countryCode, fieldName, ref holidayRow) && this.Columns.Contains(fieldName))
					{
						// HolidaysInPeriod.GetHolidayTime rewrites the cell's time column using
						// the holiday row found for this country and day.
						TimeStringCol timeCol = new TimeStringCol(DataHelper.ToString(planRow[fieldName], null));
						HolidaysInPeriod.GetHolidayTime(holidayRow, ref timeCol);
						planRow[fieldName] = (timeCol == null ? null : timeCol.ToString());
					}
				}
			}
		}

		/// <summary>
		/// The key is the country code, an underscore, then the day column name. holidayRow is
		/// assigned only on a hit, so the caller's value is stale after a miss.
		/// </summary>
		private static bool isHoliday(Hashtable holidayCells, string countryCode, string fieldName, ref DataRow holidayRow)
		{
			string key = string.Format("{0}_{1}", countryCode, fieldName);
			if (holidayCells.ContainsKey(key))
			{
				holidayRow = (DataRow)holidayCells[key];
				return true;
			}

			return false;
		}

		/// <summary>
		/// For each row with absences in the stored period, every day in that period is cut by the
		/// absence times for that day.
		/// </summary>
		public void ClearAbsences(Absences absences)
		{
			foreach (DataRow planRow in this.Rows)
			{
				int employeeID = (int)planRow[EMPLOYEE_ID_FIELD];
				DataRow[] absenceRows = absences.FindDateAbsences(employeeID, this.startDate, this.endDate, null);
				if (absenceRows != null && absenceRows.Length > 0)
				{
					for (DateTime date = this.startDate; date <= this.endDate; date = date.AddDays(1))
					{
						TimeStringCol absenceTimes = Absences.GetTimeStringCol(absenceRows, date);
						cutFromPlannedTime(planRow, date, absenceTimes);
					}
				}
			}
		}

		/// <summary>
		/// Only cells that have planned time and face a positive absence length are changed. Breaks
		/// are cut first, then the absence, and the result replaces the cell even when the absence
		/// covers part of the day. An empty result becomes DBNull.
		/// </summary>
		private void cutFromPlannedTime(DataRow planRow, DateTime date, TimeStringCol absenceTimes)
		{
			string dateKey = date.ToString(DATE_FIELD_FORMAT);
			string plannedTime = DataHelper.ToString(planRow[dateKey]);

			if ((!CommonFunctions.IsZeroTimeString(plannedTime)) && absenceTimes.Length > TimeSpan.Zero)
			{
				TimeStringCol scheduleCol = new TimeStringCol(plannedTime);
				TimeStringCol workCol = scheduleCol.CutBreaks();
				workCol = workCol.CutTimeStrings(absenceTimes);
				planRow[dateKey] = (workCol.Length == TimeSpan.Zero ? DBNull.Value : (object)workCol.ToString());
			}
		}

		/// <summary>
		/// Every row contributes a string, empty cells included, and
		/// TimeStringCol.FromTimeStringList merges them into one column.
		/// </summary>
		public TimeStringCol GetTotalTime(string fieldName)
		{
			IList<string> timeStrings = new List<string>();

			foreach (DataRow row in this.Rows)
			{
				string timeString = DataHelper.ToString(row[fieldName]);
				timeStrings.Add(timeString);
			}

			return TimeStringCol.FromTimeStringList(timeStrings);
		}

		/// <summary>
		/// Depends on the clock. A missing end date falls back to MaxValue, so that employee never
		/// counts as former.
		/// </summary>
		public static bool IsFormerEmployeeRow(DataRow planRow)
		{
			DateTime endDate = DataHelper.ToDateTime(planRow[EMPLOYEE_END_DATE_FIELD], DateTime.MaxValue);

			return endDate < DateTime.Today;
		}

		/// <summary>
		/// Inclusive overlap test: an employee who ends on the period's first day is active. A
		/// missing start or end leaves that side open.
		/// </summary>
		public static bool IsActiveEmployee(DataRow planRow, DateTime startDate, DateTime endDate)
		{
			DateTime empStartDate = DataHelper.ToDateTime(planRow[EMPLOYEE_START_DATE_FIELD], DateTime.MinValue);
			DateTime empEndDate = DataHelper.ToDateTime(planRow[EMPLOYEE_END_DATE_FIELD], DateTime.MaxValue);

			return ((empStartDate <= endDate) && (empEndDate >= startDate));
		}

		/// <summary>
		/// A missing employee set falls back to -1, so it matches only a salary period whose SET_ID
		/// is -1.
		/// </summary>
		public static bool IsEmployeeSalaryPeriod(DataRow planRow, DataRow salaryPeriod)
		{
			int salaryPeriodSetID = (int)salaryPeriod["SET_ID"];
			int empSetID = DataHelper.ToInt(planRow[EMPLOYEE_SAL_PERIOD_SET_ID_FIELD], -1);

			return (salaryPeriodSetID == empSetID);
		}

		/// <summary>
		/// CurrentRows leaves deleted rows out.
		/// </summary>
		public DataRow[] FindEmployeeRows(int employeeID)
		{
			string filter = string.Format("{0} = {1}", EMPLOYEE_ID_FIELD, employeeID);

			return this.Select(filter, null, DataViewRowState.CurrentRows);
		}

		/// <summary>
		/// Returns a new detached row. With no match it stays blank; with one match it copies that
		/// row. With several, it takes the first row's values and then merges each day's non-null
		/// cells across all the rows.
		/// </summary>
		public DataRow GetJoinedEmployeeRow(int employeeID)
		{
			DataRow[] planRows = this.FindEmployeeRows(employeeID);
			DataRow joinedRow = this.NewRow();

			if (planRows.Length > 0)
			{
				// The copy includes the first row's PLAN_ID, so adding the joined row to this
				// table would break the primary key.
				joinedRow.ItemArray = planRows[0].ItemArray;
				if (planRows.Length > 1)
				{
					for (DateTime date = this.startDate; date <= this.endDate; date = date.AddDays(1))
					{
						string dateField = date.ToString(Plan.DATE_FIELD_FORMAT);
						IList<string> timeColList = new List<string>();
						foreach (DataRow planRow in planRows)
						{
							if (planRow[dateField] != System.DBNull.Value)
							{
								timeColList.Add(DataHelper.ToString(planRow[dateField]));
							}
						}
						TimeStringCol timeCol = TimeStringCol.FromTimeStringList(timeColList);
						// With several rows, a day that is empty in all of them gets the string of
						// an empty collection rather than DBNull.
						joinedRow[dateField] = timeCol.ToString();
					}
				}
			}

			return joinedRow;
		}

		/// <summary>
		/// Looks up, in the given plan, the row with the same employee and department as planRow.
		/// Both values are cast directly, so DBNull in either throws.
		/// </summary>
		public static bool GetPlanRow(Plan plan, DataRow planRow, out DataRow foundRow)
		{
			int employeeID = (int)planRow[Plan.EMPLOYEE_ID_FIELD];
			int departmentID = (int)planRow[Plan.DEP_ID_FIELD];

			if (plan.FindRow(employeeID, departmentID, out foundRow))
				return true;

			return false;
		}

		/// <summary>
		/// A missing row and a DBNull cell both give an empty string, because DBNull.ToString
		/// returns String.Empty.
		/// </summary>
		public static string GetPlanRowValue(Plan plan, DataRow planRow, string columnName)
		{
			DataRow foundRow;
			if (GetPlanRow(plan, planRow, out foundRow))
				return foundRow[columnName].ToString();

			return String.Empty;
		}


		/// <summary>
		/// The dictionary serves only as a set of distinct employee IDs; the key order is not
		/// guaranteed.
		/// </summary>
		public ICollection<int> GetEmployeeIDList()
		{
			IDictionary<int, object> idDictionary = new Dictionary<int, object>();

			foreach (DataRow planRow in this.Rows)
			{
				int employeeID = (int)planRow[EMPLOYEE_ID_FIELD];
				if (!idDictionary.ContainsKey(employeeID))
				{
					idDictionary.Add(employeeID, null);
				}
			}

			return idDictionary.Keys;
		}

		/// <summary>
		/// Builds each employee's record from the first row met for that employee; later rows in
		/// other departments are ignored.
		/// </summary>
		public ICollection<EmployeeRecord> GetEmployeeList()
		{
			IDictionary<int, EmployeeRecord> empDictionary = new Dictionary<int, EmployeeRecord>();

			foreach (DataRow planRow in this.Rows)
			{
				int employeeID = (int)planRow[EMPLOYEE_ID_FIELD];
				if (!empDictionary.ContainsKey(employeeID))
				{
					EmployeeRecord empRecord = FillEmployeeData(planRow, new EmployeeRecord());
					empDictionary.Add(employeeID, empRecord);
				}
			}

			return empDictionary.Values;
		}

		/// <summary>
		/// True for the employee's own department, or when Departments.IsParentDep reports a match
		/// for the given department as the first argument and the row's department as the second.
		/// </summary>
		public static bool IsUnderDepartment(DataRow planRow, int departmentID, Departments departments)
		{
			int empDepID = (int)planRow[Plan.DEP_ID_FIELD];

			return empDepID == departmentID || departments.IsParentDep(departmentID, empDepID);
		}

	}
}
