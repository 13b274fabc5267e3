/*
 * Keeps log entries for installs, each keyed by an auto-increment LOG_ID and carrying a required
 * note, user and date. Its helpers find, count, delete or re-key the entries of one INSTALL_ID.
 */
using System;
using System.Data;
using System.Collections;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class DepInstallLog : DataTable
	{
		#region Construction

		public const string TABLE_NAME		= "DEP_INSTALL_LOG";
		public const string LOG_ID_FIELD	= "LOG_ID";
		public const string INSTALL_ID_FIELD= "INSTALL_ID";
		public const string NOTE_FIELD		= "NOTE";
		public const string USER_FIELD		= "USER";
		public const string DATE_FIELD		= "DATE";


		public DepInstallLog()
		{
			buildTable();
		}


		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn primaryKey = Columns.Add(LOG_ID_FIELD, typeof(int));
				primaryKey.AllowDBNull = false;				// Primary keys must not allow NULLs
				primaryKey.AutoIncrement = true;			// The primary key should auto-increment
				primaryKey.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{primaryKey};
			
			Columns.Add(INSTALL_ID_FIELD, typeof(int)).AllowDBNull = false; 
			Columns.Add(NOTE_FIELD, typeof(string)).AllowDBNull = false; 
			Columns.Add(USER_FIELD, typeof(string)).AllowDBNull = false; 
			Columns.Add(DATE_FIELD, typeof(DateTime)).AllowDBNull = false; 
		}

		#endregion

		#region Data operations

		public void UpdateDepInstallIDs(Hashtable newInstallRows)
		{
			DataHelper.ReplaceIDs(this, newInstallRows, INSTALL_ID_FIELD);
		}


		/// <summary>
		/// Select with only a filter returns current rows, so entries already marked deleted are
		/// neither returned nor counted by CountInstallRows.
		/// </summary>
		public DataRow[] FindInstallRows(int installID)
		{
			return this.Select(string.Format("{0} = {1}", INSTALL_ID_FIELD, installID));
		}


		public void DeleteInstallRows(int installID)
		{
			DataRow[] rows = FindInstallRows(installID);
			foreach(DataRow row in rows)
			{
				// Rows added since the last AcceptChanges are removed outright; other rows are
				// marked deleted.
				row.Delete();
			}
		}


		public int CountInstallRows(int installID)
		{
			DataRow[] rows = FindInstallRows(installID);
			return rows.Length;
		}

		#endregion
	}
}
