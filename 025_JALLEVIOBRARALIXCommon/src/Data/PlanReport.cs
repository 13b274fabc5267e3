/*
 * Defines a DataTable whose columns are built in its constructor: week number, start and end dates
 * held as strings, two int columns, employee and department names, and a text column plus a double
 * hours column for each day from Monday to Sunday. Callers read and write cells through the public
 * name constants, and GetWeekDayFieldName derives a day's pair of names from a DayOfWeek.
 */
namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents a PlanReport table.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class PlanReport : System.Data.DataTable
	{
		#region Constructors

		public PlanReport()
		{
			// Every NewRow on this table takes its schema from this call, so columns exist before
			// any row is made.
			buildTable();
		}

		#endregion

		#region Static members

		/// <summary>
		/// Builds the PlanReport table.
		/// </summary>
		private void buildTable()
		{
			// TableName + Columns
			TableName = TABLE_NAME;
			// No primary key is declared, so Rows.Find on this table throws, and
			// DataHelper.MergeTableRows works here only with asNewRows set, since its other path
			// looks rows up by key.
			Columns.Add(WEEKNR_FIELD, typeof(int));
			Columns.Add(STARTDATE_FIELD, typeof(string));
			Columns.Add(ENDDATE_FIELD, typeof(string));
			Columns.Add(STARTON_FIELD, typeof(int));
			Columns.Add(ENDON_FIELD, typeof(int));
			Columns.Add(EMPLOYEENAME_FIELD, typeof(string));
			Columns.Add(DEPARTMENTNAME_FIELD, typeof(string));

			// Each day is a text column followed by a double hours column, and the Monday to
			// Sunday order fixes the column ordinals.
			Columns.Add(MONDAY_FIELD, typeof(string));
			Columns.Add(MONDAYHOURS_FIELD, typeof(double));
			Columns.Add(TUESDAY_FIELD, typeof(string));
			Columns.Add(TUESDAYHOURS_FIELD, typeof(double));
			Columns.Add(WEDNESDAY_FIELD, typeof(string));
			Columns.Add(WEDNESDAYHOURS_FIELD, typeof(double));
			Columns.Add(THURSDAY_FIELD, typeof(string));
			Columns.Add(THURSDAYHOURS_FIELD, typeof(double));
			Columns.Add(FRIDAY_FIELD, typeof(string));
			Columns.Add(FRIDAYHOURS_FIELD, typeof(double));
			Columns.Add(SATURDAY_FIELD, typeof(string));
			Columns.Add(SATURDAYHOURS_FIELD, typeof(double));
			Columns.Add(SUNDAY_FIELD, typeof(string));
			Columns.Add(SUNDAYHOURS_FIELD, typeof(double));
		}

		/// <summary>
		/// Gets the name of a detail field by day of week.
		/// </summary>
		public static string GetWeekDayFieldName(System.DayOfWeek dayOfWeek, out string hoursFieldName)
		{
			// DayOfWeek.Monday gives MONDAY and MONDAYHours, which differ in case from the
			// constants; DataColumnCollection matches such names case-insensitively when no exact
			// match exists.
			string weekDay = System.Enum.GetName(typeof(System.DayOfWeek), dayOfWeek).ToUpper();
			hoursFieldName = weekDay + "Hours";
			return weekDay;
		}

		#endregion

		#region Constants

		/// <summary>
		/// Name of table.
		/// </summary>
		public const string TABLE_NAME =		"PlanReport";
		public const string WEEKNR_FIELD =		"WeekNr";
		public const string STARTDATE_FIELD =	"StartDate";
		public const string ENDDATE_FIELD =		"EndDate";
		public const string STARTON_FIELD =		"StartOn";
		public const string ENDON_FIELD =		"EndOn";
		public const string EMPLOYEENAME_FIELD =	"EmployeeName";
		public const string DEPARTMENTNAME_FIELD =	"DepartmentName";
		public const string MONDAY_FIELD =		"Monday";
		public const string MONDAYHOURS_FIELD =		"MondayHours";
		public const string TUESDAY_FIELD =		"Tuesday";
		public const string TUESDAYHOURS_FIELD =	"TuesdayHours";
		public const string WEDNESDAY_FIELD =		"Wednesday";
		public const string WEDNESDAYHOURS_FIELD =		"WednesdayHours";
		public const string THURSDAY_FIELD =		"Thursday";
		public const string THURSDAYHOURS_FIELD =	"ThursdayHours";
		public const string FRIDAY_FIELD =		"Friday";
		public const string FRIDAYHOURS_FIELD =		"FridayHours";
		public const string SATURDAY_FIELD =		"Saturday";
		public const string SATURDAYHOURS_FIELD =	"SaturdayHours";
		public const string SUNDAY_FIELD =		"Sunday";
		public const string SUNDAYHOURS_FIELD =		"SundayHours";

		#endregion

	}

}
