/*
 * Defines the in-memory EMPLOYEES DataTable and its column names as constants, which
 * EmployeeRecord also uses to read rows, plus static helpers for single employee rows.
 * GetEmployeePosition needs a Positions table keyed by ID, so that Rows.Find can look up an
 * employee's POSITION_ID. The update methods rewrite department and position ids after the related
 * rows receive new ids. FindDepEmployees selects employees of a department and its
 * sub-departments, optionally leaving out those whose employment has ended.
 */
using System;
using System.Data;

using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class Employees : DataTable
	{

		#region Constants
		public const string TABLE_NAME = "EMPLOYEES";

		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string TABLE_NR_FIELD = "TABLE_NR";
		public const string SALARY_NR_FIELD = "SALARY_NR";
		public const string CARD_ID_FIELD = "CARD_ID";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string DEP_NAME_FIELD = "DEP_NAME";
		public const string LAST_NAME_FIELD = "LAST_NAME";
		public const string FIRST_NAME_FIELD = "FIRST_NAME";
		public const string FULL_NAME_FIELD = "FULL_NAME";
		public const string FULL_NAME_SEARCH_FIELD = "FULL_NAME_SEARCH";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string POSITION_ID_FIELD = "POSITION_ID";
		public const string SOCIALSECURITY_ID_FIELD = "SOCIALSECURITY_ID";
		public const string GIRO_FIELD = "GIRO";
		public const string MUNICIPALITY_ID_FIELD = "MUNICIPALITY_ID";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		public const string GENDER_FIELD = "GENDER";
		public const string MARITAL_FIELD = "MARITAL";
		public const string PICTURE_ID_FIELD = "PICTURE_ID";
		public const string BIRTH_DATE_FIELD = "BIRTH_DATE";
		public const string SALARY_PERIOD_SET_ID_FIELD = "SALARY_PERIOD_SET_ID";
		public const string VALID_RULE_SET_ID_FIELD = "VALID_RULE_SET_ID";
		public const string LAST_CHANGED_FIELD = "LAST_CHANGED";
		public const string USER_ID_FIELD = "USER_ID";
		public const string SEARCH_FIELD = "SEARCH";
		#endregion

		#region Constructors
		public Employees()  : base()
		{
			buildTable();
		}
		#endregion

		#region Private methods
		/// <summary>
		/// EMPLOYEE_ID is the primary key, so adding two rows with the same id throws. Only
		/// EMPLOYEE_ID, LAST_NAME and FIRST_NAME reject DBNull.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			DataColumn idColumn = this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			this.PrimaryKey = new DataColumn[] {idColumn};
			
			this.Columns.Add(TABLE_NR_FIELD, typeof(int));
			this.Columns.Add(SALARY_NR_FIELD, typeof(string));
			this.Columns.Add(CARD_ID_FIELD, typeof(string));
			this.Columns.Add(DEP_ID_FIELD, typeof(int));
			this.Columns.Add(LAST_NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(FIRST_NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(FULL_NAME_FIELD, typeof(string));
			this.Columns.Add(FULL_NAME_SEARCH_FIELD, typeof(string));
			this.Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			this.Columns.Add(POSITION_ID_FIELD, typeof(int));
			this.Columns.Add(SOCIALSECURITY_ID_FIELD, typeof(string));
			this.Columns.Add(GIRO_FIELD, typeof(string));
			this.Columns.Add(MUNICIPALITY_ID_FIELD, typeof(short));
			this.Columns.Add(START_DATE_FIELD, typeof(DateTime));
			this.Columns.Add(END_DATE_FIELD, typeof(DateTime));
			this.Columns.Add(GENDER_FIELD, typeof(int));
			this.Columns.Add(MARITAL_FIELD, typeof(int));
			this.Columns.Add(PICTURE_ID_FIELD, typeof(int));
			this.Columns.Add(BIRTH_DATE_FIELD, typeof(DateTime));
			this.Columns.Add(SALARY_PERIOD_SET_ID_FIELD, typeof(int));
			this.Columns.Add(VALID_RULE_SET_ID_FIELD, typeof(int));
			this.Columns.Add(LAST_CHANGED_FIELD, typeof(DateTime));
			this.Columns.Add(USER_ID_FIELD, typeof(int));
			this.Columns.Add(SEARCH_FIELD, typeof(string));
		}
		#endregion

		#region Public methods

		/// <summary>
		/// GENDER is stored as int and cast straight to Gender; DBNull becomes Gender.Unknown.
		/// </summary>
		public static Gender GetGender(DataRow employeeRow)
		{
			if (employeeRow[GENDER_FIELD] == DBNull.Value)
			{
				return Gender.Unknown;
			}
			return (Gender)employeeRow[GENDER_FIELD];
		}

		/// <summary>
		/// Rows.Find needs a primary key on positions, which the Positions constructor sets on ID.
		/// Female employees get INT_NAME_SHE when it is filled; all others, and women without a
		/// female name, get INT_NAME_HE. With no matching row, positionID is -1 and null is
		/// returned.
		/// </summary>
		public static string GetEmployeePosition(DataRow employeeRow, Positions positions, out int positionID)
		{
			DataRow positionRow = positions.Rows.Find(employeeRow[Employees.POSITION_ID_FIELD]);
			if (positionRow != null)
			{
				Gender gender = Employees.GetGender(employeeRow);
				positionID = (int)positionRow[Positions.ID_FIELD];
				
				if (gender == Gender.Female && positionRow[Positions.INT_NAME_SHE_FIELD] != DBNull.Value)
				{
					return (string)positionRow[Positions.INT_NAME_SHE_FIELD];
				}
				else
				{
					return (string)positionRow[Positions.INT_NAME_HE_FIELD];
				}
			}
			
			positionID = -1;
			return null;
		}

		/// <summary>
		/// A DBNull end date is treated as MaxValue, so employees without an end date are never
		/// former.
		/// </summary>
		public static bool IsFormerEmployee(DataRow employeeRow)
		{
			DateTime endDate = 
				DataHelper.ToDateTime(employeeRow[END_DATE_FIELD], DateTime.MaxValue);
			return (endDate < DateTime.Today);
		}

		#region Translations - Overloaded
		/// <summary>
		/// Deleted rows are skipped because reading their current values throws.
		/// </summary>
		public void UpdateIntTexts(string countryCode)
		{
			foreach (DataRow row in this.Rows)
			{
				if (row.RowState != DataRowState.Deleted)
				{
					UpdateIntTexts(row, countryCode);
				}
			}			
		}

		/// <summary>
		/// FULL_NAME must be filled, since the cast throws on DBNull. The search column receives
		/// the same name passed through CommonFunctions.NoNationalChars.
		/// </summary>
		public static void UpdateIntTexts(DataRow employeeRow, string countryCode)
		{
			string name = (string)employeeRow[Employees.FULL_NAME_FIELD];
			employeeRow[FULL_NAME_SEARCH_FIELD] = CommonFunctions.NoNationalChars(name);
		}

		public static string GetAccessibleRowFilter(DataTable accessibleDeps)
		{
			return Departments.GetAccessibleDepFilter(accessibleDeps, false);
		}

		#endregion

		#region Update ID's (overloaded)
		public void UpdateDepartmentIDs(Hashtable newDepartmentTable)
		{
			DataHelper.ReplaceIDs(this, newDepartmentTable, DEP_ID_FIELD);
		}
		
		/// <summary>
		/// Keys are the position ids employees currently hold, and values are Positions rows whose
		/// ID may since have changed, in the shape built by Positions.GetNewRowTable. Only
		/// non-deleted rows with a matching key and a different new ID are rewritten. For example,
		/// key 5 pointing at a row now holding ID 12 moves every employee with position 5 to 12. A
		/// null or empty table does nothing, and every non-deleted employee needs a POSITION_ID, as
		/// the int cast throws on DBNull.
		/// </summary>
		public void UpdatePositionIDs(Hashtable newPositionTable)
		{
			if (newPositionTable != null && newPositionTable.Count > 0)
			{
				int employeePositionID;
				DataRow newPositionRow;
				int newPositionID;
				foreach (DataRow employeeRow in this.Rows)
				{
					if (employeeRow.RowState != DataRowState.Deleted)
					{
						employeePositionID = (int)employeeRow[POSITION_ID_FIELD];
						if (newPositionTable.ContainsKey(employeePositionID))
						{
							newPositionRow = (DataRow)(newPositionTable[employeePositionID]);
							newPositionID = (int)newPositionRow[Positions.ID_FIELD]; // ID_FIELD (=> POSITIONS.ID) is defined to be AutoIncrement
							if (employeePositionID != newPositionID)
							{
								employeeRow[POSITION_ID_FIELD] = newPositionID;
							}
						}
					}
				}
			}
		}
		#endregion

		#region data functions

		/// <summary>
		/// The department's own id is appended to its children's ids, so department 3 with children
		/// 7 and 9 gives the filter "DEP_ID IN (7,9,3)". Without former employees, a row also needs
		/// END_DATE null or later than today, so an employment ending today is left out.
		/// </summary>
		public DataRow[] FindDepEmployees(int departmentID, Departments departments, bool includeFormerEmployees)
		{
			IList<int> departmentIDs = departments.GetChildDepIDs(departmentID);
			departmentIDs.Add(departmentID);

			if (includeFormerEmployees)
			{
				return this.Select(String.Format("{0} IN ({1})", DEP_ID_FIELD, CommonFunctions.BuildCommaSepList(departmentIDs)));
			}
			else
			{
				return this.Select(string.Format("{0} IN ({1}) AND ({2} IS NULL OR {2} > '{3}')",
					DEP_ID_FIELD, 
					CommonFunctions.BuildCommaSepList(departmentIDs),
					END_DATE_FIELD, DateTime.Today.ToString("yyyy-MM-dd")));
			}
		}
		#endregion
		#endregion
	}
}
