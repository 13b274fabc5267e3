/*
 * Collects staffing issues, one row per date and role, carrying the planned time, the unhandled
 * time slices, display text and lists of suggested employees. Several columns store whole objects
 * (TimeStringCol, arrays and IList instances) rather than scalar values, so the table works as an
 * in-memory result structure. Callers add a row with AddRow, find it again by date and role, and
 * then append suggestions to the row's lists, which are created on first use.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for ShiftRolePlanIssues.
	/// </summary>
	[DesignerCategory("Code")]
	public class ShiftRolePlanIssues : DataTable
	{
		public const string TABLE_NAME = "ShiftRolePlanIssues";

		public const string ID_FIELD = "ID";
		public const string DATE_FIELD = "DATE";
		public const string ROLE_ID_FIELD = "ROLE_ID";
		public const string ROLE_NAME_FIELD = "ROLE_NAME";
		public const string PEOPLE_AMMOUNT_FIELD = "PEOPLE_AMMOUNT";
		public const string PLANNED_TIME_FIELD = "PLANNED_TIME";
		public const string UNHANDLED_TIME_FIELD = "UNHANDLED_TIME";
		public const string ISSUE_TIME_TEXT_FIELD = "ISSUE_TIME_TEXT";
		public const string SUGGESTED_EMPLOYEES_FIELD = "SUGGESTED_EMPLOYEES";
		public const string ALL_SUGGESTED_EMPLOYEES_FIELD = "ALL_SUGGESTED_EMPLOYEES";

		public ShiftRolePlanIssues()
		{
			buildTable();
		}

		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			// ID auto-increments from 1 and is the only key, so nothing prevents two rows with the
			// same date and role.
			DataColumn col = this.Columns.Add(ID_FIELD, typeof(int));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { col };	

			this.Columns.Add(DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add(ROLE_ID_FIELD, typeof(int)).AllowDBNull = false;
			this.Columns.Add(ROLE_NAME_FIELD, typeof(String));
			this.Columns.Add(PEOPLE_AMMOUNT_FIELD, typeof(int));
			// These object-typed columns keep references to the objects given, so later changes to
			// those objects show through the row.
			this.Columns.Add(PLANNED_TIME_FIELD, typeof(TimeStringCol));
			this.Columns.Add(UNHANDLED_TIME_FIELD, typeof(TimeStringCol[]));
			this.Columns.Add(ISSUE_TIME_TEXT_FIELD, typeof(string));
			this.Columns.Add(SUGGESTED_EMPLOYEES_FIELD, typeof(IList<SuggestedEmployeeRec>));
			this.Columns.Add(ALL_SUGGESTED_EMPLOYEES_FIELD, typeof(IList<SuggestedEmployeeRec>));
		}

		public DataRow AddRow(DateTime date, int roleID, string roleName, int peopleAmmount, TimeStringCol plannedTime, TimeStringCol[] unhandledTime, 
			string issueTimeText)
		{
			DataRow row = this.NewRow();
			row[DATE_FIELD] = date;
			row[ROLE_ID_FIELD] = roleID;
			row[ROLE_NAME_FIELD] = roleName;
			row[PEOPLE_AMMOUNT_FIELD] = peopleAmmount;
			row[PLANNED_TIME_FIELD] = plannedTime;
			row[UNHANDLED_TIME_FIELD] = unhandledTime;
			row[ISSUE_TIME_TEXT_FIELD] = issueTimeText;
			this.Rows.Add(row);
			return row;
		}

		public DataRow FindIssueRow(DateTime date, int roleID)
		{
			// The date goes into the filter as quoted text from its default formatting, and the
			// first of any matching rows is returned, or null when none match.
			DataRow[] rows = this.Select(string.Format("{0} = '{1}' AND {2} = {3}", DATE_FIELD, date, ROLE_ID_FIELD, roleID));
			if (rows.Length > 0)
			{
				return rows[0];
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Creates the list on the first call. Later adds change the list object directly, so the
		/// row's RowState does not change for them.
		/// </summary>
		public void AddToAllSuggestedEmployees(ref DataRow row, SuggestedEmployeeRec employee)
		{
			if (row[ALL_SUGGESTED_EMPLOYEES_FIELD] == DBNull.Value)
			{
				row[ALL_SUGGESTED_EMPLOYEES_FIELD] = new List<SuggestedEmployeeRec>();
			}
			IList<SuggestedEmployeeRec> suggestedEmployees = (IList<SuggestedEmployeeRec>)row[ALL_SUGGESTED_EMPLOYEES_FIELD];
			suggestedEmployees.Add(employee);
		}

		/// <summary>
		/// Same on-demand list handling as AddToAllSuggestedEmployees, but for the
		/// SUGGESTED_EMPLOYEES column.
		/// </summary>
		public void AddToSuggestedEmployees(ref DataRow row, SuggestedEmployeeRec employee)
		{
			if (row[SUGGESTED_EMPLOYEES_FIELD] == DBNull.Value)
			{
				row[SUGGESTED_EMPLOYEES_FIELD] = new List<SuggestedEmployeeRec>();
			}
			IList<SuggestedEmployeeRec> suggestedEmployees = (IList<SuggestedEmployeeRec>)row[SUGGESTED_EMPLOYEES_FIELD];
			suggestedEmployees.Add(employee);
		}
	}
}
