/*
 * Reads flex rule sets and their editions, and saves edits to both in one SQL transaction. Changed
 * sets are collected by SET_ID, and the edition changes are folded into that change set. The sets
 * are then written before the editions, so the edition rows can take the keys of newly added sets.
 * The combined change sets go to the in-memory log only after the commit.
 */
using System;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for FlexRuleSystem.
	/// </summary>
	public class FlexRuleSystem
	{
		private FlexRuleSetData flexRuleSetData = new FlexRuleSetData();
		private FlexRuleSetEditionData flexRuleSetEditionData = new FlexRuleSetEditionData();

		public FlexRuleSets GetFlexRuleSets()
		{
			return flexRuleSetData.GetFlexRuleSets();
		}

		public FlexRuleSetEditions GetFlexRuleSetEditions()
		{
			return flexRuleSetEditionData.GetFlexRuleSetEditions();
		}

		public void UpdateFlexRules(FlexRuleSets flexRuleSets, FlexRuleSetEditions flexRuleSetEditions)
		{
			using (SqlConnection conn = new SqlConnection(Configuration.ConnectionString))
			{
				conn.Open();
				SqlTransaction transaction = conn.BeginTransaction();
				try
				{
					// Flex rule sets and editions
					System.Collections.Hashtable addedRows, updatedRows, deletedRows;
					DataHelper.GetChangedRowTables(flexRuleSets, "SET_ID", out addedRows, out updatedRows, out deletedRows);
					// Takes updatedRows by ref and may replace it, using the editions linked by
					// SET_ID; the result is what gets logged as updated.
					DataHelper.UpdateChangedRowsFromSubTable(flexRuleSets, flexRuleSetEditions, "SET_ID", addedRows, ref updatedRows, deletedRows); // Updates modified
					flexRuleSetData.UpdateFlexRuleSets(flexRuleSets, transaction);
					// Must come after the sets are saved and before the editions are written.
					flexRuleSetEditions.UpdateSetIDs(addedRows);
					flexRuleSetEditionData.UpdateFlexRuleSetEditions(flexRuleSetEditions, transaction);
					
					transaction.Commit();
					LogSystem.AddAsChangesToMemLog("Flex rules", addedRows, updatedRows, deletedRows);
				} 
				catch (Exception ex) 
				{
					// Rolls back both tables on any failure, and no log entry is made.
					transaction.Rollback();
					throw ex;
				}
			}
		}

	}
}
