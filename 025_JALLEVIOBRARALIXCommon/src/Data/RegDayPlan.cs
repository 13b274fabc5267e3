/*
 * Holds a day-by-day grid for a date range. Each row carries one plan row's employee and
 * department data, and each day from the start date to the end date adds a column whose cells hold
 * a RegDaySpec. FindAddRow fetches or creates a row by plan ID, filling a new row through
 * CopyData. FillEmployeeData copies a row's employee columns back into an EmployeeRecord. The date
 * range is fixed when the constructor builds the columns.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class RegDayPlan : DataTable
	{
		// TABLE
		public const string TABLE_NAME = "Reg_Day_Plan";

		// COLUMNS
		public const string PLAN_ID_FIELD = "PLAN_ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string TABLE_NR_FIELD = "TABLE_NR";
		public const string EMPLOYEE_NAME_FIELD = "EMPLOYEE_NAME";
		public const string CARD_ID_FIELD = "CARD_ID";
		public const string SALARY_NR_FIELD = "SALARY_NR";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string DEP_NAME_FIELD = "DEP_NAME";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string POSITION_FIELD = "POSITION";
		public const string DEP_SORT_FIELD = "DEP_SORT";

		private DateTime startDate;
		private DateTime endDate;


		/// <summary>
		/// Setting StartDate or EndDate only changes the stored value; the day columns built in the
		/// constructor stay as they are.
		/// </summary>
		public DateTime StartDate
		{
			get { return startDate; }
			set { startDate = value; }
		}
		public DateTime EndDate
		{
			get { return endDate; }
			set { endDate = value; }
		}


		public RegDayPlan(DateTime startDate, DateTime endDate)
		{
			this.startDate = startDate;
			this.endDate = endDate;
			buildTable(startDate, endDate);
		}


		private void buildTable(DateTime startDate, DateTime endDate)
		{
			this.TableName = TABLE_NAME;

			// FindAddRow searches this key. Although the column auto-increments, CopyData
			// overwrites it with the source row's PLAN_ID, so the keys follow the plan table.
			DataColumn idColumn = this.Columns.Add(PLAN_ID_FIELD, typeof(Int32));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idColumn };

			this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32));
			this.Columns.Add(TABLE_NR_FIELD, typeof(Int32));
			this.Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(CARD_ID_FIELD, typeof(string));
			this.Columns.Add(SALARY_NR_FIELD, typeof(string));
			this.Columns.Add(DEP_ID_FIELD, typeof(Int32));
			this.Columns.Add(DEP_NAME_FIELD, typeof(string));
			this.Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			this.Columns.Add(POSITION_FIELD, typeof(string));
			this.Columns.Add(DEP_SORT_FIELD, typeof(int));

			// Days are inclusive: a start and end three days apart give four columns, and an end
			// before the start gives none. The comparison includes time of day, so a start later
			// in the day than an end on the same date also gives none.
			for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
			{
				// Each column is named by its date alone, so a day's cell is read by formatting
				// the date the same way.
				string colName = date.ToString("yyyy-MM-dd");
				this.Columns.Add(colName, typeof(RegDaySpec));
			}
		}


		/// <summary>
		/// regPlanRow must hold an int PLAN_ID. When a row with that key already exists it is
		/// returned unchanged and departmentName is ignored, so the first call for a plan sets its
		/// department name.
		/// </summary>
		public DataRow FindAddRow(DataRow regPlanRow, string departmentName)
		{
			int planID = (int)regPlanRow[PLAN_ID_FIELD];
			DataRow row = this.Rows.Find(planID);
			if (row == null)
			{
				row = NewRow();
				CopyData(regPlanRow, departmentName, ref row);
				this.Rows.Add(row);
			}
			return row;
		}


		public static void CopyData(DataRow planRow, string departmentName, ref DataRow regDayPlanRow)
		{
			regDayPlanRow[PLAN_ID_FIELD] = planRow[PLAN_ID_FIELD];
			regDayPlanRow[EMPLOYEE_ID_FIELD] = planRow[EMPLOYEE_ID_FIELD];
			regDayPlanRow[TABLE_NR_FIELD] = planRow[TABLE_NR_FIELD];
			regDayPlanRow[EMPLOYEE_NAME_FIELD] = planRow[EMPLOYEE_NAME_FIELD];
			regDayPlanRow[CARD_ID_FIELD] = planRow[CARD_ID_FIELD];
			regDayPlanRow[SALARY_NR_FIELD] = planRow[SALARY_NR_FIELD];
			regDayPlanRow[DEP_ID_FIELD] = planRow[DEP_ID_FIELD];
			regDayPlanRow[DEP_NAME_FIELD] = departmentName;
			regDayPlanRow[COUNTRY_CODE_FIELD] = planRow[COUNTRY_CODE_FIELD];
			regDayPlanRow[POSITION_FIELD] = planRow[POSITION_FIELD];
			regDayPlanRow[DEP_SORT_FIELD] = planRow[DEP_SORT_FIELD];
		}


		public static EmployeeRecord FillEmployeeData(DataRow regDayPlanRow, EmployeeRecord employeeRecord)
		{
			// Employee ID, name, country code, position and department ID are cast directly and
			// expect values to be present; table number, card ID and salary number go through
			// DataHelper.
			employeeRecord.EmployeeID = (int)regDayPlanRow[RegDayPlan.EMPLOYEE_ID_FIELD];
			employeeRecord.TableNr = DataHelper.ToInt(regDayPlanRow[RegDayPlan.TABLE_NR_FIELD], 0);
			employeeRecord.EmployeeName = (string)regDayPlanRow[RegDayPlan.EMPLOYEE_NAME_FIELD];
			employeeRecord.CountryCode = (string)regDayPlanRow[RegDayPlan.COUNTRY_CODE_FIELD];
			employeeRecord.Position = (string)regDayPlanRow[RegDayPlan.POSITION_FIELD];
			employeeRecord.DepartmentID = (int)regDayPlanRow[RegDayPlan.DEP_ID_FIELD];
			employeeRecord.CardID = DataHelper.ToString(regDayPlanRow[RegDayPlan.CARD_ID_FIELD]);
			employeeRecord.SalaryNr = DataHelper.ToString(regDayPlanRow[RegDayPlan.SALARY_NR_FIELD]);
			return employeeRecord;
		}
	}
}
