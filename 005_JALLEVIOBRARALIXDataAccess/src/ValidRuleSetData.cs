using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Data access class for ValidRuleSets table
	/// </summary>
	public class ValidRuleSetData
	{
		public const string SET_ID_PARAM = "@SET_ID";
		public const string NAME_PARAM = "@NAME";
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public ValidRuleSetData()
		{
			dataAdapter = new SqlDataAdapter();
			// The adapter fills into the "VALID_RULE_SETS" table of the typed set, so that table
			// name must match the one in ValidRuleSets.
			dataAdapter.TableMappings.Add("Table", "VALID_RULE_SETS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// Each command is built once per instance and then reused; later calls only reset
			// parameter values and rebind the connection.
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetValidRuleSets]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// No source column is set here, so the value comes only from what the caller
				// assigns; GetRuleSets() leaves it unset for the procedure to treat as absent.
				selectCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4);
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertValidRuleSets]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output direction lets the adapter write the new database key back into the
				// SET_ID column of the inserted row after each insert.
				insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			// The transaction is reassigned on every call, so a command used earlier inside a
			// transaction is reset to null when called without one.
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateValidRuleSets]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The key is taken from the original row version, so a row whose SET_ID was edited
				// in memory still updates the database row it was loaded from.
				updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else // This way we can reuse SqlCommands
			{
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
				deleteCommand = new SqlCommand("[DeleteValidRuleSets]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		/// <summary>
		/// Method that executes the GetValidRuleSets stored procedure.
		/// This method returns all Valid Rule/Sets
		/// </summary>
		public ValidRuleSets GetRuleSets()
		{
			// Fill opens and closes the shared connection itself when it is closed, so no explicit
			// Open is needed here.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			ValidRuleSets rulesets = new ValidRuleSets();
			dataAdapter.Fill(rulesets);
			return rulesets;
		}

		/// <summary>
		/// Method that executes the GetValidRuleSets stored procedure.
		/// This method returns a Valid Rule Set by its id
		/// </summary>
		public ValidRuleSets GetRuleSets(int set_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Only this overload sets the id; the command is shared, so the value is cleared again
			// by the next call to getSelectCommand.
			dataAdapter.SelectCommand.Parameters[SET_ID_PARAM].Value = set_id;
			ValidRuleSets rulesets = new ValidRuleSets();
			dataAdapter.Fill(rulesets);
			return rulesets;
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateRuleSets(ValidRuleSets rulesets)
		{
			UpdateRuleSets(rulesets, null);
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateRuleSets(ValidRuleSets rulesets, SqlTransaction trans)
		{
			// With a transaction, the commands must run on the transaction's own connection,
			// otherwise SqlClient rejects them.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			// Inserted, modified and deleted rows all go through this one adapter, so all three
			// commands must be set before the save.
			Common.Data.DataHelper.UpdateSafely(dataAdapter, rulesets);
		}

		// <summary>
		/// Method that deletes a ValidRoleSet 
		/// </summary>
		public void DeleteRuleSets(int set_id)
		{
			// Passes no transaction, so this delete always runs on its own connection outside any
			// caller's transaction.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[SET_ID_PARAM].Value = set_id;
			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
	}
}
