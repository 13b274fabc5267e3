/*
 * An export result summary table whose nine columns hold a date, a department ID and name, agreed,
 * planned, registered and paid hours as decimals, a country code and a pay sum. The constructor
 * builds the columns. No primary key is set and every column accepts null, so the table allows
 * duplicate rows.
 */
namespace JALLEVIO.BRARALIX.Common.Data {
	using System;
	using System.ComponentModel;
	using System.Data;

	[DesignerCategoryAttribute("Code")]
	public class ExportResultSum : DataTable {
		#region public constants (Column names) -----------------------------
		public const string TABLE_NAME = "EXPORT_RESULT_SUM";
		public const string DATE_FIELD = "DATE";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string DEP_NAME_FIELD = "DEP_NAME";
		public const string AGREED_HOURS_FIELD = "AGREED_HOURS";
		public const string PLANNED_HOURS_FIELD = "PLANNED_HOURS";
		public const string REGISTERED_HOURS_FIELD = "REGISTERED_HOURS";
		public const string PAID_HOURS_FIELD = "PAID_HOURS";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string PAY_SUM_FIELD = "PAY_SUM";
		#endregion

		#region public constructors
		public ExportResultSum () {
			buildTable();
		}
		#endregion

		#region private methods ---------------------------------------
		#region buildTable -----------------------------------------
		/// <summary>
		/// Only columns are added here; with no primary key, Rows.Find throws on this table.
		/// </summary>
		private void buildTable () {
			// create table
			//
			this.TableName = TABLE_NAME;

			// create fields
			//
			Columns.Add (DATE_FIELD, typeof (DateTime));
			Columns.Add (DEP_ID_FIELD, typeof (int));
			Columns.Add (DEP_NAME_FIELD, typeof (string));
			Columns.Add (AGREED_HOURS_FIELD, typeof (decimal));
			Columns.Add (PLANNED_HOURS_FIELD, typeof (decimal));
			Columns.Add (REGISTERED_HOURS_FIELD, typeof (decimal));
			Columns.Add (PAID_HOURS_FIELD, typeof (decimal));
			Columns.Add (COUNTRY_CODE_FIELD, typeof (string));
			Columns.Add (PAY_SUM_FIELD, typeof (decimal));
		}
		#endregion
		#endregion
	}
}
