/*
 * Defines the in-memory REG_DETAILS table, which holds per employee, department and day a planned
 * value, a note, an approval and a time-bank setting. Rows are located by the triple of employee
 * id, department id and date through a Select filter, and the first match is used. AddNewRow
 * creates such a row with an auto-increment id. FindChangedEmployeeIDs gathers the employees
 * touched by unsaved changes. GetAddToTimebankValue turns the time-bank column into a
 * FlexRuleAddToTBValues value, with Undefined as the fallback.
 */
using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class RegDetails : DataTable
	{
		#region Constants
		public const string TABLE_NAME = "REG_DETAILS";
		public const string REG_DETAIL_ID_FIELD = "REG_DETAIL_ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string REG_DATE_FIELD = "REG_DATE";
		public const string PLANNED_FIELD = "PLANNED";
		public const string NOTE_FIELD = "NOTE";
		public const string APPROVED_BY_FIELD = "APPROVED_BY";
		public const string ADD_TO_TIMEBANK_FIELD = "ADD_TO_TIMEBANK";
		#endregion

		#region Constructors
		public RegDetails()  : base()
		{
			buildTable();
		}
		#endregion

		#region Private methods
		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			// Rows created with NewRow get ids 1, 2, 3 and so on.
			DataColumn idColumn = this.Columns.Add(REG_DETAIL_ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			//Set Auto-increment
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1; // Defaults to 0
			this.PrimaryKey = new DataColumn[] {idColumn};

			this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(int)).AllowDBNull = false;
			this.Columns.Add(DEP_ID_FIELD, typeof(int)).AllowDBNull = false;
			this.Columns.Add(REG_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add(PLANNED_FIELD, typeof(string));
			this.Columns.Add(NOTE_FIELD, typeof(string));
			this.Columns.Add(APPROVED_BY_FIELD, typeof(string));
			this.Columns.Add(ADD_TO_TIMEBANK_FIELD, typeof(string));
		}

		#endregion

		#region Public methods
		/// <summary>
		/// The date goes into the filter without a time of day, so a row's REG_DATE must be at
		/// midnight to match. The first match is returned through regDetailRow together with its
		/// PLANNED text, which is null when PLANNED is DBNull. With no match, both results are
		/// null.
		/// </summary>
		public string GetRegisteredValue(int employeeID, int depID, DateTime date, 
			out DataRow regDetailRow)
		{
			// Find the value
			string filter = String.Format("{0} = {1} AND {2} = {3} AND {4} = '{5}'",
				EMPLOYEE_ID_FIELD, employeeID, 
				DEP_ID_FIELD, depID,
				REG_DATE_FIELD, date.Date.ToString("yyyy-MM-dd"));
			DataRow[] rows = this.Select(filter);

            if (rows.Length > 0)
            {
                regDetailRow = rows[0];
                return DataHelper.ToString(regDetailRow[PLANNED_FIELD], null);
            }
			regDetailRow = null;
			return null;
		}

		/// <summary>
		/// Uses the same filter as GetRegisteredValue: it returns true with the first matching row,
		/// or false with a null row.
		/// </summary>
		public bool FindRow(int employeeID, int departmentID, DateTime date, 
			out DataRow regDetailsRow)
		{
			DataRow[] rows =
				this.Select(String.Format("{0} = {1} AND {2} = {3} AND {4} = '{5}'",
				EMPLOYEE_ID_FIELD, employeeID,
				DEP_ID_FIELD, departmentID,
				REG_DATE_FIELD, date.ToString("yyyy-MM-dd")));

			if (rows != null && rows.Length > 0)
			{
				regDetailsRow = rows[0];
				return true;
			}
			regDetailsRow = null;
			return false;
		}

		/// <summary>
		/// Checks, if the regDetailsRow is empty regarding GenTime-data that is stored in this table.
		/// 
		/// Data stored in the GenTime-fields:
		///  - Planned by supervisor
		///  - Note
		///  - Approved for
		/// </summary>
		public static bool IsEmptyRow(DataRow regDetailsRow)
		{
			// ADD_TO_TIMEBANK counts as well, so a row holding only a time-bank setting is not
			// empty.
			return (regDetailsRow[RegDetails.PLANNED_FIELD] == DBNull.Value &&
					regDetailsRow[RegDetails.NOTE_FIELD] == DBNull.Value &&
					regDetailsRow[RegDetails.APPROVED_BY_FIELD] == DBNull.Value &&
					regDetailsRow[RegDetails.ADD_TO_TIMEBANK_FIELD] == DBNull.Value);
		}

		/// <summary>
		/// The date is stored as given, so a time of day would keep FindRow and GetRegisteredValue
		/// from matching the row. REG_DETAIL_ID comes from auto-increment. The row is added at once
		/// and may be filled afterwards through the returned reference.
		/// </summary>
		public DataRow AddNewRow(int employeeID, int departmentID, DateTime date)
		{
			DataRow newRow = this.NewRow();
			newRow[RegDetails.EMPLOYEE_ID_FIELD] = employeeID;
			newRow[RegDetails.DEP_ID_FIELD] = departmentID;
			newRow[RegDetails.REG_DATE_FIELD] = date;
			this.Rows.Add(newRow);
			return newRow;
		}

		/// <summary>
		/// GetChanges returns null when nothing changed, which leaves employeeIDs untouched. The
		/// dictionary serves as a set: each id is added once with a null value, so the same
		/// dictionary can collect ids across several calls.
		/// </summary>
		public void FindChangedEmployeeIDs(ref IDictionary<int, object> employeeIDs)
		{
			DataTable changes = GetChanges();
			if (changes != null)
			{
				int employeeID;
				foreach (DataRow row in changes.Rows)
				{
					// Deleted rows keep only their original values, so the employee id is read
					// from the Original version.
					if (row.RowState == DataRowState.Deleted)
					{
						employeeID = (int)row[EMPLOYEE_ID_FIELD, DataRowVersion.Original];
					}
					else
					{
						employeeID = (int)row[EMPLOYEE_ID_FIELD];
					}
					if (!employeeIDs.ContainsKey(employeeID))
					{
						employeeIDs.Add(employeeID, null);
					}
				}
			}
		}

		/// <summary>
		/// Undefined is returned when no row exists and is also the default handed to the row
		/// overload.
		/// </summary>
		public FlexRuleAddToTBValues GetAddToTimebankValue(int employeeID, int departmentID, DateTime date)
		{
			DataRow regDetailsRow;

			if (FindRow(employeeID, departmentID, date, out regDetailsRow))
			{
				return GetAddToTimebankValue(regDetailsRow, FlexRuleAddToTBValues.Undefined);
			}
			return FlexRuleAddToTBValues.Undefined;
		}

		/// <summary>
		/// Gets the AddToTimebankValue from regDetailsRow via DataHelper.ToEnum().
		/// </summary>
		/// <param name="regDetailsRow"></param>
		/// <param name="defAddToTBValue"></param>
		/// <returns></returns>
		public static FlexRuleAddToTBValues GetAddToTimebankValue(DataRow regDetailsRow, FlexRuleAddToTBValues defAddToTBValue)
		{
			return (FlexRuleAddToTBValues)DataHelper.ToEnum(
				regDetailsRow[RegDetails.ADD_TO_TIMEBANK_FIELD],
				typeof(FlexRuleAddToTBValues),
				defAddToTBValue);
		}
		#endregion
	}
}
