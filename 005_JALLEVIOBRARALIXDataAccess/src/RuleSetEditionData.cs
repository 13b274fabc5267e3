/*
 * Reads and writes rule set edition rows through the GetRuleSetEditions, InsertRuleSetEditions,
 * UpdateRuleSetEditions and DeleteRuleSetEditions stored procedures. One SqlDataAdapter and four
 * commands, each built on first use and cached, are shared by all calls. Every call rebinds its
 * commands to this instance's connection or, when a transaction is given, to that transaction's
 * connection. Reads fill a fresh RuleSetEditions, optionally filtered by one edition ID. Batched
 * changes go through DataHelper.UpdateSafely, and single deletes run the delete procedure
 * directly.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class RuleSetEditionData
	{
		// Parameters used with InsertRuleSetEditions and UpdateRuleSetEditions
		public const string EDITION_ID_PARAM = "@EDITION_ID";
		public const string SET_ID_PARAM = "@SET_ID";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// Instance connection for reads and non-transactional writes. Fill opens and closes it
		/// when it is closed; DeleteRuleSetEditions opens it explicitly.
		/// </summary>
		private SqlConnection conn = new SqlConnection( JALLEVIO.BRARALIX.Common.Configuration.ConnectionString );

		public RuleSetEditionData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to RULE_SET_EDITIONS, so filled
			// rows land in that table.
			dataAdapter.TableMappings.Add("Table", "RULE_SET_EDITIONS");
		}

		/// <summary>
		/// Created once, then cleaned through DataAccessHelper.CleanCommandParameters on reuse. It
		/// is rebound to the given connection on every call.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetRuleSetEditions]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The select command has just this one filter, @EDITION_ID.
				selectCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertRuleSetEditions]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// Output parameter bound to EDITION_ID: after each inserted row, the adapter
				// writes the key returned by the procedure back into the row.
				SqlParameter Edition_IdParam = insertCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				Edition_IdParam.Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			// A non-null trans must belong to conn; UpdateRuleSetEditions guarantees this by
			// passing trans.Connection.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateRuleSetEditions]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				SqlParameter Edition_IdParam = updateCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				// Takes the key from the row's original version, so the update targets the stored
				// row even if EDITION_ID was edited in memory.
				Edition_IdParam.SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteRuleSetEditions]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public RuleSetEditions GetRuleSetEditions()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			RuleSetEditions ruleseteditions = new RuleSetEditions();
			dataAdapter.Fill(ruleseteditions);
			return ruleseteditions;
		}
		public RuleSetEditions GetRuleSetEditions(int edition_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EDITION_ID_PARAM].Value = edition_id;
			RuleSetEditions ruleseteditions = new RuleSetEditions();
			dataAdapter.Fill(ruleseteditions);
			return ruleseteditions;
		}

		public void UpdateRuleSetEditions(RuleSetEditions ruleseteditions)
		{
			UpdateRuleSetEditions(ruleseteditions, null);
		}

		public void UpdateRuleSetEditions(RuleSetEditions ruleseteditions, SqlTransaction trans)
		{
			// A given transaction supplies the connection too, so all inserts, updates and deletes
			// of this batch run inside it.
			SqlConnection theConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(theConn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(theConn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(theConn, trans);
			DataHelper.UpdateSafely(dataAdapter, ruleseteditions);
		}

		public void DeleteRuleSetEditions(int edition_id)
		{
			// Uses the cached delete command with a null transaction, so this delete stands
			// outside any batch transaction.
			SqlCommand command = getDeleteCommand(conn, null);
			command.Parameters[EDITION_ID_PARAM].Value = edition_id; 

			try
			{
				// Opened here and closed in finally even when the procedure throws. If conn is
				// already open, Open throws.
				conn.Open();
				command.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
	}
}
