/*
 * Holds weekly agreement details in memory, one row per agreement, week number and dep ID, each
 * with a string column for every weekday. The weekday columns are named after the upper-cased
 * English DayOfWeek names, so GetWeekDayFieldName can turn a DayOfWeek into a column name without
 * a lookup table.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Agreement detail table.
	/// </summary>
	[DesignerCategory("Code")]
	public class AgreementDetails : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME				= "AGREEMENT_DETAILS";
		// Column names
		public const string AGREEMENT_ID_FIELD		= "AGREEMENT_ID";
		public const string WEEK_NR_FIELD			= "WEEK_NR";
		public const string DEP_ID_FIELD			= "DEP_ID";
		public const string MONDAY_FIELD			= "MONDAY";
		public const string TUESDAY_FIELD			= "TUESDAY";
		public const string WEDNESDAY_FIELD			= "WEDNESDAY";
		public const string THURSDAY_FIELD			= "THURSDAY";
		public const string FRIDAY_FIELD			= "FRIDAY";
		public const string SATURDAY_FIELD			= "SATURDAY";
		public const string SUNDAY_FIELD			= "SUNDAY";
		#endregion	// Constants

		#region Static methods
		/// <summary>
		/// Upper-casing the enum name yields the column name, e.g. DayOfWeek.Monday gives "MONDAY",
		/// which equals MONDAY_FIELD; renaming a weekday constant would break this mapping.
		/// </summary>
		public static string GetWeekDayFieldName(DayOfWeek dayOfWeek)
		{
			return Enum.GetName(typeof(DayOfWeek), dayOfWeek).ToUpper();
		}
		#endregion	// Static methods

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public AgreementDetails()
		{
			buildTable();
		}
		#endregion	// Constructor

		#region Methods
		/// <summary>
		/// Build this table.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			DataColumn agreementIDCol = Columns.Add(AGREEMENT_ID_FIELD, typeof(int));
			agreementIDCol.AllowDBNull = false;
			// The byte type limits week numbers to 0 through 255.
			DataColumn weekNrCol=Columns.Add(WEEK_NR_FIELD, typeof(byte));
			DataColumn depIDCol=Columns.Add(DEP_ID_FIELD, typeof(int));
			// The three columns together form the key, so adding a second row with the same
			// agreement, week and dep values throws a ConstraintException, and none of them may be
			// null.
			this.PrimaryKey = new DataColumn[] { agreementIDCol, weekNrCol, depIDCol };

			DataColumn mondayCol=Columns.Add(MONDAY_FIELD, typeof(string));
			DataColumn tuesdayCol=Columns.Add(TUESDAY_FIELD, typeof(string));
			DataColumn wednesdayCol=Columns.Add(WEDNESDAY_FIELD, typeof(string));
			DataColumn thursdayCol=Columns.Add(THURSDAY_FIELD, typeof(string));
			DataColumn fridayCol=Columns.Add(FRIDAY_FIELD, typeof(string));
			DataColumn saturdayCol=Columns.Add(SATURDAY_FIELD, typeof(string));
			DataColumn sundayCol=Columns.Add(SUNDAY_FIELD, typeof(string));
		}
		#endregion	// Methods
	}
}
