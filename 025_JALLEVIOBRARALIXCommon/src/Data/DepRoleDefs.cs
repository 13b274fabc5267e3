/*
 * Links departments to roles through a composite (DEP_ID, ROLE_ID) key. ContainsRole and
 * DeleteRole look up the pair formed from the DepartmentID property and the ROLE_ID of the given
 * row, so DepartmentID must be set first.
 */
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class DepRoleDefs : DataTable
	{
		public const string TABLE_NAME	 		= "DEP_ROLE_DEFS";

		public const string DEP_ID_FIELD 		= "DEP_ID";
		public const string ROLE_ID_FIELD 		= "ROLE_ID";

		private int departmentID;
		public int DepartmentID
		{
			get { return departmentID; }
			set { departmentID = value; }
		}


		public DepRoleDefs()
		{
			buildTable();
		}


		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn depIDColumn = Columns.Add(DEP_ID_FIELD, typeof(int));
				depIDColumn.AllowDBNull = false;
			DataColumn roleIDColumn = Columns.Add(ROLE_ID_FIELD, typeof(int));
				roleIDColumn.AllowDBNull = false;
			PrimaryKey = new DataColumn[]{depIDColumn, roleIDColumn};
		}


		public void AddNewRow(int depID, int roleID)
		{
			DataRow row = this.NewRow();
			row[DEP_ID_FIELD] = depID;
			row[ROLE_ID_FIELD] = roleID;
			// Rows.Add throws a ConstraintException if the pair already exists.
			this.Rows.Add(row);
		}


		public bool ContainsRole(DataRow depRole)
		{
			int roleID = (int)depRole[ROLE_ID_FIELD];
			return (Rows.Find(new object[]{departmentID, roleID}) != null);		
		}


		public void DeleteAllRows()
		{
			// Deletes from the array returned by Select rather than from Rows, because deleting an
			// added row removes it from that collection.
			foreach(DataRow row in Select())
			{
				row.Delete();
			}
		}


		public void DeleteRole(DataRow depRole)
		{
			int roleID = (int)depRole[ROLE_ID_FIELD];
			DataRow row = this.Rows.Find(new object[]{departmentID, roleID});
			if (row != null)
			{
				row.Delete();
			}
		}


		public void UpdateDepIDs(int oldDepID, int newDepID)
		{
			if (oldDepID != newDepID)
			{
				foreach(DataRow row in Rows)
				{
					// Deleted rows are skipped because their current values cannot be read. The
					// DepartmentID property is not changed here.
					if (row.RowState != DataRowState.Deleted)
					{
						int depID = (int)row[DEP_ID_FIELD];
						if (depID == oldDepID)
						{
							row[DEP_ID_FIELD] = newDepID;
						}
					}
				}
			}
		}
	}
}
