/*
 * Records which employees belong to which department's virtual group, keyed by the department and
 * employee ID pair, with the employee's full name kept for display.
 */
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for VirtualGroupEmployees.
	/// </summary>
	[DesignerCategory("Code")]
	public class VirtualGroupEmployees : DataTable
	{
		public const string TABLE_NAME = "DEP_VG_EMPL";

		public const string DEP_ID_FIELD = "DEP_ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string EMPLOYEE_FULL_NAME = "FULL_NAME";

		public VirtualGroupEmployees()
		{
			buildTable();
		}

		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			DataColumn depCol = this.Columns.Add(DEP_ID_FIELD, typeof(int));
			depCol.AllowDBNull = false;
			DataColumn emplCol = this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
			emplCol.AllowDBNull = false;
			// The composite primary key makes each department and employee pair unique and allows
			// Rows.Find with both values.
			this.PrimaryKey = new DataColumn[] { depCol, emplCol };
			this.Columns.Add(EMPLOYEE_FULL_NAME, typeof(string));
		}

		/// <summary>
		/// Returns true and the new row when the pair was absent. When the pair already exists it
		/// returns false with the existing row, and the given name is not written to it.
		/// </summary>
		public bool FindAddRow(int departmentID, int employeeID, string employeeFullName, out DataRow row)
		{
			row = this.Rows.Find(new object[] { departmentID, employeeID });
			if (row == null)
			{
				row = this.NewRow();
				row[DEP_ID_FIELD] = departmentID;
				row[EMPLOYEE_ID_FIELD] = employeeID;
				row[EMPLOYEE_FULL_NAME] = employeeFullName;
				this.Rows.Add(row);
				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Returns false when the pair is absent; otherwise it marks the row deleted, which removes
		/// it at once if it was added since the last AcceptChanges.
		/// </summary>
		public bool FindDeleteRow(int departmentID, int employeeID)
		{
			DataRow row = this.Rows.Find(new object[] { departmentID, employeeID });
			if (row != null)
			{
				row.Delete();
				return true;
			}
			else
			{
				return false;
			}
		}
	}
}
