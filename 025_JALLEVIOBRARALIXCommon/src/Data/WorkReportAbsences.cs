/*
 * Defines an absence table named ABSENCE_MATRIX with an auto-numbered int primary key and three
 * text columns for absence code, type and value, all named by the public constants.
 */
namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents a WorkReportAbsence table.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class WorkReportAbsences : System.Data.DataTable
	{
		#region Constructors

		public WorkReportAbsences()
		{
			buildTable();
		}

		#endregion

		#region Static members

		/// <summary>
		/// Builds the workreport table.
		/// </summary>
		private void buildTable()
		{
			// TableName + Columns
			TableName = TABLE_NAME;
			System.Data.DataColumn idColumn = Columns.Add(ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			// With seed 1 and the default step of one, successive NewRow calls get IDs 1, 2, 3,
			// and the primary key lets Rows.Find look rows up by ID.
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;
			PrimaryKey = new System.Data.DataColumn[] { idColumn };
			Columns.Add(ABSENCE_CODE_FIELD, typeof(string));
			Columns.Add(TYPE_FIELD, typeof(string));
			Columns.Add(VALUE_FIELD, typeof(string));
		}

		#endregion

		#region Constants

		/// <summary>
		/// Name of table.
		/// </summary>
		public const string TABLE_NAME = "ABSENCE_MATRIX";
		public const string ID_FIELD = "ID";
		public const string ABSENCE_CODE_FIELD = "ABSENCE_CODE";
		public const string TYPE_FIELD = "TYPE";
		public const string VALUE_FIELD = "VALUE";

		#endregion

	}

}
