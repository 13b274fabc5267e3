/*
 * Holds skill grades for an employee, with one grade per employee and skill pair enforced by the
 * composite primary key, and builds a sortable key from them.
 */
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class EmployeeSkills : DataTable
  {
    public const string TABLE_NAME="EMPLOYEE_SKILLS";
    public const string EMPLOYEE_ID_FIELD="EMPLOYEE_ID";
    public const string SKILL_ID_FIELD="SKILL_ID";
    public const string GRADE_FIELD="GRADE";

    private int employeeID;
    public int EmployeeID
    {
      get {return employeeID;}
      set {employeeID = value;}
    }

    public EmployeeSkills(int employeeID) : this()
    {
      this.employeeID = employeeID;
    }

    public EmployeeSkills()
		{
			buildTable();
		}

    private void buildTable()
    {
      this.TableName=EmployeeSkills.TABLE_NAME;
      DataColumn cid = this.Columns.Add(EMPLOYEE_ID_FIELD,typeof(int));
      cid.AllowDBNull=false;
      DataColumn sid = this.Columns.Add(SKILL_ID_FIELD,typeof(int));
      sid.AllowDBNull=false;
      this.PrimaryKey =new DataColumn[] {cid,sid};
      this.Columns.Add(GRADE_FIELD,typeof(byte));
    }

    public string GetImportanceKey()
	  {
	    string rcq;
	    int rc=this.Rows.Count; 
	    int gr=0;
	    byte itemGrade;
	    foreach (DataRow row in this.Rows)
		  {
		    itemGrade=DataHelper.ToByte(row[GRADE_FIELD],0);
		    gr+=itemGrade; 
		  }
	    // Three skills graded 2, 4 and 5 give "09997_09989". More skills or higher grades give a
	    // smaller string, so these rows come first in an ascending sort.
	    rcq = string.Format("{0:00000}_{1:00000}",10000-rc,10000-gr);
	    return rcq;
	  }
  }
}
