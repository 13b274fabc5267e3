/*
 * Holds department installations in a typed table with an auto-incrementing INSTALL_ID key
 * starting at 1, a required department ID, and optional name and note text. AddNewRow creates a
 * row for a department and leaves the name null when none is given. Two methods rewrite department
 * IDs in existing rows: one passes a whole mapping table to DataHelper.ReplaceIDs, and the other
 * swaps a single old ID for a new one.
 */
namespace JALLEVIO.BRARALIX.Common.Data {
	using System.Collections;
	using System.ComponentModel;
	using System.Data;

	/// <summary>
	/// Represents a typed in-memory cache of data. It stores department
	/// installations.
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class DepInstalls : DataTable {
		#region public constants (column names) -----------------------------
		public const string TABLE_NAME = "DEP_INSTALLS";
		public const string INSTALL_ID_FIELD = "INSTALL_ID";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string NAME_FIELD = "NAME";
		public const string NOTE_FIELD = "NOTE";
		#endregion

		#region public constructors
		public DepInstalls() {
			buildTable();
		}
		#endregion

		#region private methods
		private void buildTable() {
			this.TableName = TABLE_NAME;

			// define columns
			DataColumn installationIDColumn = Columns.Add(INSTALL_ID_FIELD, typeof(int));
			installationIDColumn.AllowDBNull = false;
			installationIDColumn.AutoIncrement = true;
			installationIDColumn.AutoIncrementSeed = 1;

			DataColumn[] columns = new DataColumn [1];
			// SetValue puts the ID column at index 0, the same as an indexer assignment.
			columns.SetValue(installationIDColumn, 0);
			PrimaryKey = columns;

			DataColumn departmentIDColumn = Columns.Add(DEP_ID_FIELD, typeof(int));
			departmentIDColumn.AllowDBNull = false;

			Columns.Add(NAME_FIELD, typeof(string));
			Columns.Add(NOTE_FIELD, typeof(string));
		}
		#endregion

		#region public functions
		public DataRow AddNewRow(int departmentID, string name) {
			DataRow row = NewRow();

			row[DEP_ID_FIELD] = departmentID;
			if (name != null) {
				row[NAME_FIELD] = name;
			}

			Rows.Add(row);

			return row;
		}
		#endregion

		#region methods that update IDs -------------------------------------
		public void UpdateDepartmentIDs(Hashtable newDepTable) {
			DataHelper.ReplaceIDs(this, newDepTable, DEP_ID_FIELD);
		}

		public void UpdateDepIDs(int oldDepID, int newDepID) {
			// Equal IDs leave nothing to change, so the scan is skipped.
			if (oldDepID != newDepID) {
				foreach (DataRow row in Rows) {
					// Deleted rows are skipped because reading a deleted row's current value
					// throws.
					if (row.RowState != DataRowState.Deleted) {
						int depID = (int)row[DEP_ID_FIELD];
						if (depID == oldDepID) {
							row[DEP_ID_FIELD] = newDepID;
						}
					}
				}
			}
		}
		#endregion
	}
}
