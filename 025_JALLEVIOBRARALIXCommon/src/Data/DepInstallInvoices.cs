/*
 * Defines an in-memory DataTable of invoices tied to installs, with its schema built once in the
 * constructor: an auto-incrementing integer primary key, a required install ID, a required date,
 * and optional amount, currency, status and note columns. The rows of one install are found with a
 * filter expression on the install column, and deletion uses that same lookup. Remapping of
 * install IDs is passed to a shared helper.
 */
using System;
using System.Collections;
using System.Data;
using System.Linq;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents the strongly named DataTable class.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class DepInstallInvoices : DataTable
	{
		public const string TABLE_NAME = "DEP_INSTALL_INVOICES";
		public const string INVOICE_ID_FIELD = "INVOICE_ID";
		public const string INSTALL_ID_FIELD = "INSTALL_ID";
		public const string INVOICE_EXT_ID_FIELD = "INVOICE_EXT_ID";
		public const string DATE_FIELD = "DATE";
		public const string AMOUNT_FIELD = "AMOUNT";
		public const string CURRENCY_NAME_FIELD = "CURRENCY_NAME";
		public const string STATUS_FIELD = "STATUS";
		public const string NOTE_FIELD = "NOTE";

		public DepInstallInvoices()
		{
			this.buildTable();
		}

		private void buildTable()
		{
			this.TableName = "DEP_INSTALL_INVOICES";
			DataColumn roleIDColumn = this.Columns.Add("INVOICE_ID", typeof(int));
			roleIDColumn.AllowDBNull = false;
			roleIDColumn.AutoIncrement = true;
			roleIDColumn.AutoIncrementSeed = 1;
			// The primary key lets Rows.Find look rows up by invoice ID and rejects duplicates.
			// Rows added without an ID are numbered from 1.
			PrimaryKey = new DataColumn[] { roleIDColumn };

			DataColumn nameColumn = this.Columns.Add("INSTALL_ID", typeof(int));
			nameColumn.AllowDBNull = false;

			this.Columns.Add("INVOICE_EXT_ID", typeof(int));
			this.Columns.Add("DATE", typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add("AMOUNT", typeof(decimal));
			this.Columns.Add("CURRENCY_NAME", typeof(string));
			this.Columns.Add("STATUS", typeof(string));
			this.Columns.Add("NOTE", typeof(string));
		}

		public void UpdateDepInstallIDs(Hashtable newInstallRows)
		{
			DataHelper.ReplaceIDs(this, newInstallRows, INSTALL_ID_FIELD);
		}

		public DataRow[] FindInstallRows(int installID)
		{
			// Builds a filter such as "INSTALL_ID = 42"; the ID is an int, so it needs no quotes.
			return this.Select(string.Format("{0} = {1}", INSTALL_ID_FIELD, installID));
		}

		public void DeleteInstallRows(int installID)
		{
			DataRow[] installRows = FindInstallRows(installID);

			foreach (DataRow installRow in installRows)
			{
				// Delete only marks rows that already existed as deleted, but it removes rows that
				// were added and never accepted.
				installRow.Delete();
			}
		}
	}
}
