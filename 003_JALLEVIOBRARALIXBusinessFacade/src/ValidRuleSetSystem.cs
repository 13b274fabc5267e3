/*
 * Loads validation rule sets, their editions and rule definitions, and saves all three in one
 * transaction on its own connection. UpdateRules gathers change tables per level and passes each
 * parent level's tables with its child table to UpdateChangedRowsFromSubTable. It writes sets,
 * then editions, then definitions, updating each child table's parent IDs from the inserted
 * parents in between. It logs after commit, and any exception rolls back and is rethrown.
 */
using System;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class ValidRuleSetSystem
	{
		ValidRuleSetData ruleSetData = new ValidRuleSetData();
		ValidRuleSetEditionData ruleSetEditionData = new ValidRuleSetEditionData();
		ValidRuleDefData ruleDefData = new ValidRuleDefData();

		public ValidRuleSets GetRuleSets()
		{
			return ruleSetData.GetRuleSets();
		}

		public ValidRuleSetEditions GetRuleSetEditions()
		{
			return ruleSetEditionData.GetRuleSetEditions();
		}

		public ValidRuleDefs GetRuleDefs()
		{
			return ruleDefData.GetRuleDefs();
		}


		public void UpdateRules(ValidRuleSets ruleSets, ValidRuleSetEditions ruleSetEditions, ValidRuleDefs ruleDefs)
		{
			SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
			conn.Open();
			SqlTransaction transaction = conn.BeginTransaction();

			try
			{
				Hashtable insertedRuleSets, modifiedRuleSets, deletedRuleSets;
				// Gathered before any write, keyed by SET_ID and EDITION_ID; the modified tables
				// go by ref, so the logged set-level table is the one
				// UpdateChangedRowsFromSubTable left.
				DataHelper.GetChangedRowTables(ruleSets, "SET_ID",
					out insertedRuleSets, out modifiedRuleSets, out deletedRuleSets);

				Hashtable insertedEditions, modifiedEditions, deletedEditions;
				DataHelper.GetChangedRowTables(ruleSetEditions, "EDITION_ID",
					out insertedEditions, out modifiedEditions, out deletedEditions);

				// delete rule defs per changed editions
				DataHelper.UpdateChangedRowsFromSubTable(ruleSetEditions, ruleDefs, "EDITION_ID",
					insertedEditions, ref modifiedEditions, deletedEditions);

				// delete rule sets and editions in dependance to changed rule sets
				DataHelper.UpdateChangedRowsFromSubTable(ruleSets, ruleSetEditions, "SET_ID",
					insertedRuleSets, ref modifiedRuleSets, deletedRuleSets);

				// Order matters: each child table takes its parents' IDs from the inserted-parent
				// table only after the parent table is written.
				ruleSetData.UpdateRuleSets(ruleSets, transaction);
				ruleSetEditions.UpdateRuleSetIDs(insertedRuleSets);
				ruleSetEditionData.UpdateRuleSetEditions(ruleSetEditions, transaction);
				ruleDefs.UpdateRuleSetEditionIDs(insertedEditions);
				ruleDefData.UpdateRuleDefs(ruleDefs, transaction);

				transaction.Commit();
				
				LogSystem.AddAsChangesToMemLog("Validation rules", insertedRuleSets, modifiedRuleSets, deletedRuleSets);
			}
			catch (Exception e)
			{
				transaction.Rollback();
				throw e;
			}
			finally
			{
				// Closed on success and failure alike.
				conn.Close();
			}
		}

	}
}
