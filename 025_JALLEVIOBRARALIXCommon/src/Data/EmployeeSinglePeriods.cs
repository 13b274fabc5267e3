using System;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Table of availability periods for a single employee; a null end date means the period is
	/// open-ended.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class EmployeeSinglePeriods : DataTable
  {
    public const string TABLE_NAME="EMPLOYEE_SINGLE_PERIODS";
    public const string ID_FIELD="ID";
    public const string EMPLOYEE_ID_FIELD="EMPLOYEE_ID";
    public const string START_DATE_FIELD="START_DATE";
    public const string END_DATE_FIELD="END_DATE";

    private int employeeID;
    /// <summary>
    /// Having employeeID here allows to save data of a single employee.
    /// The table otherwise could contain vlaues for many employees,
    /// however in this applictaion it only has data of a one employee.
    /// </summary>
    public int EmployeeID
    {
      get {return employeeID;}
      set {employeeID = value;}
    }

    public EmployeeSinglePeriods()
		{
			buildTable();
		}

    public EmployeeSinglePeriods(int employeeID) : this()
    {
      this.employeeID = employeeID;
    }

    private void buildTable()
    {
      this.TableName=EmployeeSinglePeriods.TABLE_NAME;
      DataColumn col = this.Columns.Add(ID_FIELD,typeof(int));
      col.AllowDBNull=false;
      // Ids count up from 1 for rows added in memory, so they can differ from ids stored
      // elsewhere.
      col.AutoIncrement = true;
      col.AutoIncrementSeed = 1;
      this.PrimaryKey =new DataColumn[] {col};
      DataColumn emplID = this.Columns.Add(EMPLOYEE_ID_FIELD,typeof(int));
      emplID.AllowDBNull = false;
      DataColumn dstart = this.Columns.Add(START_DATE_FIELD,typeof(DateTime));
      dstart.AllowDBNull = false;
      DataColumn dend = this.Columns.Add(END_DATE_FIELD,typeof(DateTime));
      dend.AllowDBNull = true;
    }

    /// <summary>
    /// Answers the question whether the given date is included in any of the periods.
    /// </summary>
    /// <param name="date"></param>
    /// <returns></returns>
    public bool IncludesDate(DateTime date)
    {
      // The date is passed as an ISO literal so the filter does not depend on the current culture.
      // Time of day is dropped, so a start date later on the same day as the given date does not
      // match.
      var rows = Select(string.Format("{0} <= '{2}' AND ({1} >= '{2}' OR {1} IS NULL)", START_DATE_FIELD, END_DATE_FIELD, date.ToString("yyyy-MM-dd")));
      return rows.Length > 0;
    }

    /// <summary>
    /// Answers the question whether the speecified date interval overlaps with any of the periods.
    /// </summary>
    /// <param name="startDate"></param>
    /// <param name="endDate"></param>
    /// <returns></returns>
    public bool OverlapsWithPeriod(DateTime startDate, DateTime endDate)
    {
      // Two intervals overlap when each starts no later than the other ends; an open end overlaps
      // every later interval. Touching at a single day counts as overlap, e.g. a period ending Jan
      // 5 and a range starting Jan 5.
      var rows = Select(string.Format("{0} <= '{3}' AND ({1} >= '{2}' OR {1} IS NULL)", START_DATE_FIELD, END_DATE_FIELD, startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")));
      return rows.Length>0;
    }
  }
}
