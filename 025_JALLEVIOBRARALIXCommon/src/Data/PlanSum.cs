/*
 * Builds a per-employee summary table for a date range. It has fixed employee columns keyed by
 * EMPLOYEE_ID, plus one required double column per day named by its yyyy-MM-dd date.
 * CopyEmployeeData fills the fixed columns of a summary row from a plan row with the same column
 * names, and FillEmployeeData reads them back into an EmployeeRecord.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class PlanSum : DataTable
	{
		public const string TABLE_NAME 			= "Work_Plan_Sum";

		public const string EMPLOYEE_ID_FIELD 	= "EMPLOYEE_ID";
		public const string TABLE_NR_FIELD 		= "TABLE_NR";
		public const string EMPLOYEE_NAME_FIELD = "EMPLOYEE_NAME";
		public const string COUNTRY_CODE_FIELD 	= "COUNTRY_CODE";
		public const string POSITION_ID_FIELD 	= "POSITION_ID";
		public const string POSITION_FIELD 		= "POSITION";
		public const string DEP_SORT_FIELD 		= "DEP_SORT";

		#region Instance variables and properties

		DateTime startDate;
		DateTime endDate;

		/// <summary>
		/// Changing StartDate or EndDate after construction does not add or remove day columns;
		/// those are built once from the constructor arguments.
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


		#endregion

		public PlanSum(DateTime startDate, DateTime endDate)
		{
			this.startDate = startDate;
			this.endDate = endDate;
			buildTable(startDate, endDate);
		}


		private void buildTable(DateTime startDate, DateTime endDate)
		{
			TableName = TABLE_NAME;
			
			// Generic columns
			DataColumn primaryKey = Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
				primaryKey.AllowDBNull = false;				// Primary keys must not allow NULLs
			PrimaryKey = new DataColumn[]{primaryKey};
			
			Columns.Add(TABLE_NR_FIELD, typeof(int)); 
			Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string)).AllowDBNull = false; 
			Columns.Add(COUNTRY_CODE_FIELD, typeof(string)); 
			Columns.Add(POSITION_ID_FIELD, typeof(int)); 
			Columns.Add(POSITION_FIELD, typeof(string)); 
			Columns.Add(DEP_SORT_FIELD, typeof(int)); 

			// One column per day
			for (DateTime day = startDate; day <= endDate; day = day.AddDays(1))
			{
				// Inclusive loop: a start and end three days apart give four day columns, and a
				// start after the end gives none. The times of both dates take part in the
				// comparison, so an end earlier in its day than the start drops that last day.
				string date = day.ToString("yyyy-MM-dd");
				
				DataColumn dayColumn = Columns.Add(date, typeof(double));
				// Every day column rejects null, so a row needs a value for each day before
				// Rows.Add.
				dayColumn.AllowDBNull = false;
			}
		}


		public static void CopyEmployeeData(DataRow planRow, ref DataRow planSumRow)
		{
			// DEP_SORT is copied here but is not read back by FillEmployeeData.
			planSumRow[EMPLOYEE_ID_FIELD] = planRow[EMPLOYEE_ID_FIELD];
			planSumRow[TABLE_NR_FIELD] = planRow[TABLE_NR_FIELD];
			planSumRow[EMPLOYEE_NAME_FIELD] = planRow[EMPLOYEE_NAME_FIELD];

			planSumRow[COUNTRY_CODE_FIELD] = planRow[COUNTRY_CODE_FIELD];
			planSumRow[POSITION_ID_FIELD] = planRow[POSITION_ID_FIELD];
			planSumRow[POSITION_FIELD] = planRow[POSITION_FIELD];
			planSumRow[DEP_SORT_FIELD] = planRow[DEP_SORT_FIELD];
		}


		public static EmployeeRecord FillEmployeeData(DataRow planSumRow, EmployeeRecord employeeRecord)
		{
			employeeRecord.EmployeeID = (int)planSumRow[EMPLOYEE_ID_FIELD];
			// A null TABLE_NR becomes 0, and a null POSITION_ID becomes -1 a few lines below.
			employeeRecord.TableNr = DataHelper.ToInt(planSumRow[TABLE_NR_FIELD], 0);
			// The name column rejects nulls and is cast directly; COUNTRY_CODE allows nulls in this
			// table, and a null there gives a null country code.
			employeeRecord.EmployeeName = (string)planSumRow[EMPLOYEE_NAME_FIELD];
			employeeRecord.CountryCode = DataHelper.ToString(planSumRow[COUNTRY_CODE_FIELD]);
			employeeRecord.PositionID = DataHelper.ToInt(planSumRow[POSITION_ID_FIELD], -1);
			employeeRecord.Position = DataHelper.ToString(planSumRow[POSITION_FIELD]);
			
			// Returns the same record instance it was given, now filled.
			return employeeRecord;
		}
	}
}
