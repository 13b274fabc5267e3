using System;
using System.Collections;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for ExtraPaySystem.
	/// </summary>
	public class ExtraPaySystem
	{
		public ExtraPaySystem()
		{
		}

		private ExtraPaySetData extraPaySetData = new ExtraPaySetData();
		private ExtraPaySetEditionData extraPaySetEditionData = new ExtraPaySetEditionData();
		private ExtraPayDefData extraPayDefData = new ExtraPayDefData();
 
		public ExtraPaySets GetExtraPaySets() 
		{
			return extraPaySetData.GetExtraPaySets();
		}
 
		public ExtraPaySetEditions GetExtraPaySetEditions() 
		{
			return extraPaySetEditionData.GetExtraPaySetEditions();
		}
 
		public ExtraPayDefs GetExtraPayDefs() 
		{
			return extraPayDefData.GetExtraPayDefs();
		}

		public void UpdateExtraPay(ExtraPaySets extraPaySets, ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs) 
		{
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			// Sets, editions and defs are saved in one transaction, so a failure in any of them
			// rolls back all three.
			SqlTransaction transaction = connection.BeginTransaction();
			try 
			{
				// zmenene radky
				Hashtable changedRows1, deletedRows1, addedRows1;
				// Changes are captured before any save, because saving changes the row states.
				// Sets are saved before editions and editions before defs, so each child gets its
				// parent's new ID before its own save.
				DataHelper.GetChangedRowTables(extraPaySets, "SET_ID", out changedRows1, out deletedRows1, out addedRows1);

				Hashtable changedRows2, deletedRows2, addedRows2;
				DataHelper.GetChangedRowTables(extraPaySetEditions, "EDITION_ID", out changedRows2, out deletedRows2, out addedRows2);

				// premapovat zmenene nebo smazane radky v ExtraPaySetEditions a vsechny ExtraPayDefs 
				DataHelper.UpdateChangedRowsFromSubTable(extraPaySetEditions, extraPayDefs, "EDITION_ID", 
					changedRows2, ref deletedRows2, addedRows2);

				// premapovat zmenene nebo smazane radky v ExtraPaySets a vsechny ExtraPayDefs
				DataHelper.UpdateChangedRowsFromSubTable(extraPaySets, extraPaySetEditions, "SET_ID", 
					changedRows1, ref deletedRows1, addedRows1);

				// update sad extra pays
				extraPaySetData.UpdateExtraPaySets(extraPaySets, transaction);

				// vlozi ID nove vlozenych extra pays podle jejich oldID
				extraPaySetEditions.UpdateExtraPaySetIDs(changedRows1);

				// update editions extra pays
				extraPaySetEditionData.UpdateExtraPaySetEditions(extraPaySetEditions, transaction);

				// vlozi ID nove vlozenych editions extra pays podle jejich oldID
				extraPayDefs.UpdateExtraPaySetEditionIDs(changedRows2);

				// update extra pays
				extraPayDefData.UpdateExtraPayDefs(extraPayDefs, transaction);

				// The log entry is written only after the commit, so a rolled-back save leaves
				// none; only set changes are logged.
				transaction.Commit();			
				// log zmen
				LogSystem.AddAsChangesToMemLog("Extra payments", changedRows1, deletedRows1, addedRows1);
			} 
			catch (Exception ex) 
			{
				transaction.Rollback();
				throw ex;
			} 
			finally 
			{
				// Runs on success and failure alike.
				connection.Close();
			}
		}
	}
}
