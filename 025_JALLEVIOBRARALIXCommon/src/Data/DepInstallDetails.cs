/*
 * Keeps name/value detail rows for installs in memory, each row pointing at an install by its id.
 * Rows are only added when the value is non-blank, and they can be found or deleted per install
 * id. After installs receive new ids, UpdateDepInstallIDs hands this table, the id map and the
 * install id column to DataHelper.ReplaceIDs.
 */
using System;
using System.Data;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class DepInstallDetails : DataTable
  {
    public const string TABLE_NAME="DEP_INSTALL_DETAILS";
    public const string DETAIL_ID_FIELD="DETAIL_ID";
    public const string INSTALL_ID_FIELD="INSTALL_ID";
    public const string NAME_FIELD="NAME";
    public const string VALUE_FIELD="VALUE";

    public DepInstallDetails()
		{
			buildTable();
		}

    private void buildTable()
    {
      this.TableName=DepInstallDetails.TABLE_NAME;
      DataColumn col = this.Columns.Add(DETAIL_ID_FIELD,typeof(int));
      col.AllowDBNull=false;
      // Ids start at 1 and rise by one per new row, so callers never set DETAIL_ID themselves.
      col.AutoIncrement = true;
      col.AutoIncrementSeed = 1;
      this.PrimaryKey =new DataColumn[] {col};
      DataColumn qucol = this.Columns.Add(INSTALL_ID_FIELD,typeof(int));
      qucol.AllowDBNull=false;
      DataColumn namecol = this.Columns.Add(NAME_FIELD,typeof(string));
      namecol.AllowDBNull=false;
      DataColumn valcol = this.Columns.Add(VALUE_FIELD,typeof(string));
      valcol.AllowDBNull=true;
    }

    public void UpdateDepInstallIDs(Hashtable newInstallRows)
    {
      DataHelper.ReplaceIDs(this, newInstallRows, DepInstallDetails.INSTALL_ID_FIELD);
    }

    public System.Data.DataRow AddNewRowIfFilled(int installID, string name, object value)
    {
      // Null, DBNull and whitespace-only values add nothing and return null, e.g. "  " is skipped
      // while 5 is stored as "5".
      if(value != DBNull.Value && value != null && value.ToString().Trim() != string.Empty)
      {
        System.Data.DataRow row = this.NewRow();
        row[INSTALL_ID_FIELD]=installID;
        row[NAME_FIELD]=name;
        row[VALUE_FIELD]=value.ToString();
        this.Rows.Add(row);
        return row;
      }
      return null;
    }

    public DataRow[] FindInstallRows(int installID)
    {
      // Builds a filter such as "INSTALL_ID = 7".
      return this.Select(
        string.Format("{0} = {1}", INSTALL_ID_FIELD,installID)); 
    }

    public void DeleteInstallRows(int installID)
    {
      // Select returns a separate array, so deleting rows inside the loop does not disturb the
      // enumeration.
      DataRow[] rows = FindInstallRows(installID);
      foreach (DataRow row in rows) row.Delete();
    }
  }
}
