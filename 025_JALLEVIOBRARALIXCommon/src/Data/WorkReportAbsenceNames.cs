/*
 * Defines a lookup table pairing an absence code with its name. Rows are keyed by an ID the table
 * generates from 1 upward as they are added, and both text columns accept DBNull.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class WorkReportAbsenceNames : DataTable
	{
		// TABLE
		public const string TABLE_NAME = "ABSENCE_NAMES";

		// COLUMNS
		public const string ID_FIELD = "ID";
		public const string ABSENCE_CODE_FIELD = "ABSENCE_CODE";
		public const string ABSENCE_NAME_FIELD = "ABSENCE_NAME";


		public WorkReportAbsenceNames()
		{
			buildTable();
		}


		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(Int32));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idColumn };

			// No uniqueness is set on ABSENCE_CODE, so the same code can appear in several rows.
			this.Columns.Add(ABSENCE_CODE_FIELD, typeof(string));
			this.Columns.Add(ABSENCE_NAME_FIELD, typeof(string));
		}
	}
}
