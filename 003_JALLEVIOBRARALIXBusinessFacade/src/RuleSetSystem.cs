/*
 * Loads rule sets, their editions and rule definitions, and saves all three levels in one
 * transaction. ApplyDayWeekRules stamps day and week rule values onto agreed-time records. It
 * takes each edition GetSetRows returns for the set and period and hands that edition's day hours,
 * normal and UT week rules and definition rows to updateAgreedTimes. updateAgreedTimes splits
 * records that straddle an edition edge and appends the split-off pieces to the same list, so
 * editions handled later also see them. UpdateRules writes sets, then editions, then definitions,
 * and logs only after commit.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class RuleSetSystem
	{
		RuleSetData ruleSetData = new RuleSetData();
		RuleSetEditionData ruleSetEditionData = new RuleSetEditionData();
		RuleDefData ruleDefData = new RuleDefData();

		public RuleSets GetRuleSets()
		{
			return ruleSetData.GetRuleSets();
		}

		public RuleSetEditions GetRuleSetEditions()
		{
			return ruleSetEditionData.GetRuleSetEditions();
		}

		public RuleDefs GetRuleDefs()
		{
			return ruleDefData.GetRuleDefs();
		}

		public void ApplyDayWeekRules(RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, int ruleSetID, DateTime startDate, DateTime endDate, ref IList<AgreedTime> agreedTimes)
		{
			DataRow[] editionRows = ruleSetEditions.GetSetRows(ruleSetID, startDate, endDate);
			foreach (DataRow editionRow in editionRows)
			{
				int editionID  = (int)editionRow["EDITION_ID"];
				// MinValue and MaxValue are the fallbacks passed for a missing start or end, so an
				// open-ended edition reaches every record on that side.
				DateTime editionStart = DataHelper.ToDateTime(editionRow["START_DATE"], DateTime.MinValue);
				DateTime editionEnd = DataHelper.ToDateTime(editionRow["END_DATE"], DateTime.MaxValue);

				DateTime fromDate = CommonFunctions.DateTimeMax(startDate, editionStart);
                DateTime toDate = CommonFunctions.DateTimeMin(endDate, editionEnd);

				double dayHours;
				// The boolean results are not checked; the out values go on as they come, for the
				// normal (false) and UT (true) week rule.
				ruleDefs.HasDayRule(editionID, out dayHours);
				WeekRule weekRule;
				ruleDefs.HasWeekRule(editionID, false, out weekRule);
				WeekRule utWeekRule;
				ruleDefs.HasWeekRule(editionID, true, out utWeekRule);
				DataRow[] ruleDefRows = ruleDefs.GetEditionRows(editionID);

                updateAgreedTimes(ref agreedTimes, editionStart, editionEnd, dayHours, weekRule, utWeekRule, ruleDefRows);
            }
		}

		/// <summary>
		/// Each record overlapping the edition, inclusive at both ends, gets the edition's rule
		/// values; a record not fully inside the edition is also split at the edition's edges
		/// through AgreementSystem.
		/// </summary>
		private void updateAgreedTimes(ref IList<AgreedTime> agreedTimes, DateTime editionStart, DateTime editionEnd, double dayHours, WeekRule weekRule, WeekRule utWeekRule, DataRow[] ruleDefRows)
		{
			IList<AgreedTime> newRecords = new List<AgreedTime>();

            AgreementSystem agreementSystem = new AgreementSystem();
			for (int i = 0; i < agreedTimes.Count; i++)
			{
				AgreedTime record = agreedTimes[i];
				// Overlap on whole ranges: record days 1–10 and edition days 10–20 overlap, record
				// days 1–9 do not.
				if (record.StartDate <= editionEnd && record.EndDate >= editionStart)
				{
					record.DayRuleHours = dayHours;
					record.WeekRuleHours = weekRule;
					record.UTWeekRuleHours = utWeekRule;
					record.RuleDefRows = ruleDefRows;

					if (!(editionStart <= record.StartDate && editionEnd >= record.EndDate))
					{
						// The edition reaches past the record's end, so it starts inside it; e.g.
						// record days 1–20 and edition days 5–30 cut with day 4, the last day
						// before the edition.
						if (editionEnd >= record.EndDate)
						{
							AgreedTime newRec = agreementSystem.CutAgreedTimeStart(ref record, editionStart.AddDays(-1));
							newRecords.Add(newRec);

						}
						else if (editionStart <= record.StartDate)
						{
							// Here the edition ends inside the record; record days 1–20 and an
							// edition ending on day 12 cut with day 13, the first day after it.
							AgreedTime newRec = agreementSystem.CutAgreedTimeEnd(ref record, editionEnd.AddDays(1));
							newRecords.Add(newRec);
						}
						else  // editionStart > record.StartDate && editionEnd < record.EndDate
						{
							AgreedTime newRec;
							// Edition strictly inside the record: one cut with the day before its
							// start, then one with the day after its end, on the same record,
							// giving two new pieces.
							newRec = agreementSystem.CutAgreedTimeStart(ref record, editionStart.AddDays(-1));
							newRecords.Add(newRec);
							newRec = agreementSystem.CutAgreedTimeEnd(ref record, editionEnd.AddDays(1));
							newRecords.Add(newRec);
						}
					}
				}
			}

			// Pieces are appended only after the scan, so the index loop does not visit them in
			// this call.
			foreach (AgreedTime record in newRecords)
			{
				agreedTimes.Add(record);
			}
		}

		public void UpdateRules(RuleSets ruleSets, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs)
		{
			// Opens its own connection and transaction; any exception rolls back and is rethrown,
			// and the connection is closed in every case.
			SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
			conn.Open();
			SqlTransaction transaction = conn.BeginTransaction();

			try
			{
				Hashtable insertedRuleSets, modifiedRuleSets, deletedRuleSets;
				// Change tables are gathered for both levels before any write, keyed by SET_ID and
				// EDITION_ID.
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

				// Parents are written before children, and each child table takes its parents' IDs
				// from the inserted-parent table between the two writes; sets→editions and
				// editions→definitions keep this order.
				ruleSetData.UpdateRuleSets(ruleSets, transaction);
				ruleSetEditions.UpdateRuleSetIDs(insertedRuleSets);
				ruleSetEditionData.UpdateRuleSetEditions(ruleSetEditions, transaction);
				ruleDefs.UpdateRuleSetEditionIDs(insertedEditions);
				ruleDefData.UpdateRuleDefs(ruleDefs, transaction);

				transaction.Commit();

				// Runs only after a successful commit, with the set-level tables as
				// UpdateChangedRowsFromSubTable left them.
				LogSystem.AddAsChangesToMemLog("Rules", insertedRuleSets, modifiedRuleSets, deletedRuleSets);
			}
			catch (Exception e)
			{
				transaction.Rollback();
				throw e;
			}
			finally
			{
				conn.Close();
			}
		}

	}
}
