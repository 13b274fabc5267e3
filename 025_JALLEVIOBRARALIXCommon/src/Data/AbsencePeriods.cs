/*
 * An in-memory table of absence periods whose columns are built in the constructor, so each
 * instance is ready to use once constructed. The ID column is an auto-incrementing primary key
 * starting at 1. The start and end dates are required, while the day counts are optional integers.
 * AddNewRow fills only the two dates and appends the row, so the counts stay null until set
 * elsewhere.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data {
	[DesignerCategoryAttribute("Code")]
	public class AbsencePeriods : DataTable {
		#region public constants -----------------------------------------
		public const string TABLE_NAME = "AbsencePeriods";
		public const string ID_FIELD = "ID";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		public const string DAYS_FIELD = "DAYS";
		public const string DAYS_USED_FIELD = "DAYS_USED";
		public const string DAYS_LEFT_FIELD = "DAYS_LEFT";
		public const string TRANSFER_DAYS_FIELD = "TRANSFER_DAYS";
		public const string TOTAL_TRANSFER_DAYS_FIELD = "TOTAL_TRANSFER_DAYS";
		public const string ABSENCE_ROWS_FIELD = "ABSENCE_ROWS";
		#endregion

		#region public constructors --------------------------------
		public AbsencePeriods() {
			buildTable();
		}
		#endregion

		#region private methods ------------------------------
		private void buildTable() {
			this.TableName = TABLE_NAME;

			// define columns
			DataColumn idColumn = Columns.Add(ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;

			DataColumn[] columns = new DataColumn[1];
			columns[0] = idColumn;
			PrimaryKey = columns;

			DataColumn startDateColumn = Columns.Add(START_DATE_FIELD, typeof(DateTime));
			startDateColumn.AllowDBNull = false;

			DataColumn endDateColumn = Columns.Add(END_DATE_FIELD, typeof(DateTime));
			endDateColumn.AllowDBNull = false;

			Columns.Add(DAYS_FIELD, typeof(int));
			Columns.Add(DAYS_USED_FIELD, typeof(int));
			Columns.Add(DAYS_LEFT_FIELD, typeof(int));
			Columns.Add(TRANSFER_DAYS_FIELD, typeof(int));
			Columns.Add(TOTAL_TRANSFER_DAYS_FIELD, typeof(int));
			// Each period can carry an array of related DataRow objects in this column.
			Columns.Add(ABSENCE_ROWS_FIELD, typeof(DataRow[]));
		}
		#endregion

		public DataRow AddNewRow(DateTime startDate, DateTime endDate) {
			// NewRow assigns the next auto-increment ID, so the returned row already carries its
			// key.
			DataRow row = NewRow();
			row[START_DATE_FIELD] = startDate;
			row[END_DATE_FIELD] = endDate;
			this.Rows.Add(row);
			return row;
		}
	}
}
