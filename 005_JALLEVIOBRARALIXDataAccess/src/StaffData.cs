/*
 * Three data-access classes, each owning one SqlDataAdapter and one SqlConnection built from
 * Configuration.ConnectionString. Each class creates its select, insert, update and delete
 * stored-procedure commands on first request and caches them in fields. Later requests pass the
 * cached command to DataAccessHelper.CleanCommandParameters and rebind its connection and
 * transaction. Get methods fill a new typed set through the select command, Update methods bind
 * all three write commands and hand the adapter to DataHelper.UpdateSafely, and Delete methods run
 * the delete procedure directly. Every call on one instance reuses the same command objects and
 * adapter, so calls on that instance must not overlap.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Reads and writes flex rule set editions through four stored procedures, keyed by a single
	/// integer EDITION_ID.
	/// </summary>
	public class FlexRuleSetEditionData
	{
		// Parameter names
		public const string EDITION_ID_PARAM = "@EDITION_ID";
		/// <summary>
		/// The commands below look their parameters up by these constants, so each value must match
		/// a parameter name of the stored procedures.
		/// </summary>
		public const string SET_ID_PARAM = "@SET_ID";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string FULL_TIME_PARAM = "@FULL_TIME";
		public const string CORE_TIME_PARAM = "@CORE_TIME";
		public const string IS_RELATIVE_TIME_PARAM = "@IS_RELATIVE_TIME";
		public const string BEF_PLAN_START_MINUTES_PARAM = "@BEF_PLAN_START_MINUTES";
		public const string AFTER_PLAN_START_MINUTES_PARAM = "@AFTER_PLAN_START_MINUTES";
		public const string BEF_PLAN_END_MINUTES_PARAM = "@BEF_PLAN_END_MINUTES";
		public const string AFTER_PLAN_END_MINUTES_PARAM = "@AFTER_PLAN_END_MINUTES";
		public const string MAX_MINUTES_PARAM = "@MAX_MINUTES";
		public const string MAX_MINUTES_REL_PLAN_PARAM = "@MAX_MINUTES_REL_PLAN";
		public const string USE_TIMEBANK_PARAM = "@USE_TIMEBANK";
		public const string ADD_TO_TIMEBANK_PARAM = "@ADD_TO_TIMEBANK";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";


		#region Class members
		/// <summary>
		/// These stay null until the matching get method first runs, and are reused for the life of
		/// the instance afterwards.
		/// </summary>
		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		/// <summary>
		/// Created once per instance and used by every command unless an update call supplies a
		/// transaction, whose own connection is used instead.
		/// </summary>
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion


		#region Constructor
		public FlexRuleSetEditionData()
		{
			dataAdapter = new SqlDataAdapter();
			// Fill names its first result set "Table" by default; this mapping sends those rows
			// into a table named FLEX_RULE_SET_EDITIONS instead.
			dataAdapter.TableMappings.Add("Table", "FLEX_RULE_SET_EDITIONS");
		}
		#endregion


		#region Private methods

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// On the first call the command and its single parameter are built; on any later call
			// the same object comes back after cleaning.
			if (this.selectCommand == null) //create command if not exists
			{
				//create select command
				selectCommand = new SqlCommand("[GetFlexRuleSetEditions]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// This parameter has no source column because the adapter does not fill it from
				// rows; only the caller sets its value, and the no-argument Get never does.
				selectCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4);
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			
			// The connection is reassigned on every call because the cached command may still
			// point at a connection from an earlier call.
			selectCommand.Connection = conn;
			return this.selectCommand;
		}


		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.insertCommand == null) //create command if not exists
			{
				//create insert command
				insertCommand = new SqlCommand("[InsertFlexRuleSetEditions]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// As an output parameter mapped to EDITION_ID, the id the procedure produces is
				// copied back by the adapter into the inserted row's EDITION_ID column.
				insertCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				// Sizes cap the text sent: FULL_TIME and CORE_TIME carry at most 9 characters,
				// ADD_TO_TIMEBANK 10 and DESCRIPTION 100.
				insertCommand.Parameters.Add(FULL_TIME_PARAM, SqlDbType.NVarChar, 9, "FULL_TIME");
				insertCommand.Parameters.Add(CORE_TIME_PARAM, SqlDbType.NVarChar, 9, "CORE_TIME");
				insertCommand.Parameters.Add(IS_RELATIVE_TIME_PARAM, SqlDbType.Bit, 1, "IS_RELATIVE_TIME");
				// The minute columns travel as SmallInt, so each value must lie between -32768 and
				// 32767; for example 600 minutes fits, but 40000 does not.
				insertCommand.Parameters.Add(BEF_PLAN_START_MINUTES_PARAM, SqlDbType.SmallInt, 2, "BEF_PLAN_START_MINUTES");
				insertCommand.Parameters.Add(AFTER_PLAN_START_MINUTES_PARAM, SqlDbType.SmallInt, 2, "AFTER_PLAN_START_MINUTES");
				insertCommand.Parameters.Add(BEF_PLAN_END_MINUTES_PARAM, SqlDbType.SmallInt, 2, "BEF_PLAN_END_MINUTES");
				insertCommand.Parameters.Add(AFTER_PLAN_END_MINUTES_PARAM, SqlDbType.SmallInt, 2, "AFTER_PLAN_END_MINUTES");
				insertCommand.Parameters.Add(MAX_MINUTES_PARAM, SqlDbType.SmallInt, 2, "MAX_MINUTES");
				insertCommand.Parameters.Add(MAX_MINUTES_REL_PLAN_PARAM, SqlDbType.SmallInt, 2, "MAX_MINUTES_REL_PLAN");
				insertCommand.Parameters.Add(USE_TIMEBANK_PARAM, SqlDbType.Bit, 1, "USE_TIMEBANK");
				insertCommand.Parameters.Add(ADD_TO_TIMEBANK_PARAM, SqlDbType.NVarChar, 10, "ADD_TO_TIMEBANK");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			
			insertCommand.Connection = conn;
			// Assigning the transaction even when it is null clears any transaction left on the
			// cached command by an earlier update.
			insertCommand.Transaction = trans;
			return this.insertCommand;
		}


		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.updateCommand == null) //create command if not exists
			{
				//create update command
				updateCommand = new SqlCommand("[UpdateFlexRuleSetEditions]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Taking the original row version means a row whose EDITION_ID was edited is still
				// located by the id it was loaded with, while every other parameter sends the
				// current values.
				updateCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				updateCommand.Parameters.Add(FULL_TIME_PARAM, SqlDbType.NVarChar, 9, "FULL_TIME");
				updateCommand.Parameters.Add(CORE_TIME_PARAM, SqlDbType.NVarChar, 9, "CORE_TIME");
				updateCommand.Parameters.Add(IS_RELATIVE_TIME_PARAM, SqlDbType.Bit, 1, "IS_RELATIVE_TIME");
				updateCommand.Parameters.Add(BEF_PLAN_START_MINUTES_PARAM, SqlDbType.SmallInt, 2, "BEF_PLAN_START_MINUTES");
				updateCommand.Parameters.Add(AFTER_PLAN_START_MINUTES_PARAM, SqlDbType.SmallInt, 2, "AFTER_PLAN_START_MINUTES");
				updateCommand.Parameters.Add(BEF_PLAN_END_MINUTES_PARAM, SqlDbType.SmallInt, 2, "BEF_PLAN_END_MINUTES");
				updateCommand.Parameters.Add(AFTER_PLAN_END_MINUTES_PARAM, SqlDbType.SmallInt, 2, "AFTER_PLAN_END_MINUTES");
				updateCommand.Parameters.Add(MAX_MINUTES_PARAM, SqlDbType.SmallInt, 2, "MAX_MINUTES");
				updateCommand.Parameters.Add(MAX_MINUTES_REL_PLAN_PARAM, SqlDbType.SmallInt, 2, "MAX_MINUTES_REL_PLAN");
				updateCommand.Parameters.Add(USE_TIMEBANK_PARAM, SqlDbType.Bit, 1, "USE_TIMEBANK");
				updateCommand.Parameters.Add(ADD_TO_TIMEBANK_PARAM, SqlDbType.NVarChar, 10, "ADD_TO_TIMEBANK");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return this.updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.deleteCommand == null)
			{
				//create delete command
				deleteCommand = new SqlCommand("[DeleteFlexRuleSetEditions]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// The single key is the only value the delete procedure receives; both the adapter
				// path and DeleteFlexRuleSetEditions use this same parameter.
				deleteCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return this.deleteCommand;
		}

		#endregion

		#region Public methods

		public FlexRuleSetEditions GetFlexRuleSetEditions()
		{
			// Fill opens the connection itself when it is closed and closes it again afterwards,
			// so no explicit Open is needed here.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			FlexRuleSetEditions flexruleseteditions = new FlexRuleSetEditions();
			// A fresh set is created and filled on every call, so callers never share results
			// between calls.
			dataAdapter.Fill(flexruleseteditions);
			return flexruleseteditions;
		}

		public FlexRuleSetEditions GetFlexRuleSetEditions(int edition_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// The value is assigned only after getSelectCommand returns, because that call cleans
			// the cached parameters and would otherwise undo it.
			dataAdapter.SelectCommand.Parameters[EDITION_ID_PARAM].Value = edition_id;
			FlexRuleSetEditions flexruleseteditions = new FlexRuleSetEditions();
			dataAdapter.Fill(flexruleseteditions);
			return flexruleseteditions;
		}

		public void UpdateFlexRuleSetEditions(FlexRuleSetEditions flexruleseteditions)
		{
			// Passing null makes the update run on the instance's own connection with no
			// transaction.
			UpdateFlexRuleSetEditions(flexruleseteditions, null);
		}
		
		public void UpdateFlexRuleSetEditions(FlexRuleSetEditions flexruleseteditions, SqlTransaction trans)
		{
			SqlConnection sqlcnn = null;
			// With a transaction, its connection is used, because a SqlCommand's Transaction must
			// belong to the same connection the command runs on.
			if ( trans == null )
				sqlcnn = conn;
			else
				sqlcnn = trans.Connection;
			//set commands
			dataAdapter.InsertCommand = getInsertCommand(sqlcnn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(sqlcnn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(sqlcnn, trans);

			// The writes for added, modified and deleted rows run inside DataHelper.UpdateSafely,
			// using the three commands bound just above.
			DataHelper.UpdateSafely(dataAdapter, flexruleseteditions);
		}

		/// <summary>
		/// Deletes one edition by id without going through a data set; it also rebinds the cached
		/// delete command that the adapter uses, to the instance connection with no transaction.
		/// </summary>
		public void DeleteFlexRuleSetEditions(int edition_id)
		{
			//get delete command
			SqlCommand cmdDelete = getDeleteCommand(conn, null);
			//set parameters
			cmdDelete.Parameters[EDITION_ID_PARAM].Value = edition_id;
			//execute stored procedure
			try
			{
				// Open throws if the instance connection is already open, so this must not run
				// while another operation on the same instance holds the connection.
				conn.Open();
				cmdDelete.ExecuteNonQuery();
			}
			finally
			{
				// The close sits in finally so the connection is released even when the procedure
				// raises an error.
				conn.Close();
			}
		}
		#endregion


	}

    /// <summary>
    /// Works like the edition class above for extra pay sets, keyed by a single integer SET_ID with
    /// NAME and DESCRIPTION columns.
    /// </summary>
    public class ExtraPaySetData
    {
        // Parameter names
        public const string SET_ID_PARAM = "@SET_ID";
        public const string NAME_PARAM = "@NAME";
        public const string DESCRIPTION_PARAM = "@DESCRIPTION";


        #region Class members
        SqlCommand selectCommand;
        SqlCommand insertCommand;
        SqlCommand updateCommand;
        SqlCommand deleteCommand;
        SqlDataAdapter dataAdapter;
        /// <summary>
        /// Each instance builds its own connection, used by all commands here unless an update
        /// supplies a transaction.
        /// </summary>
        SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
        #endregion


        #region Constructor
        public ExtraPaySetData()
        {
            dataAdapter = new SqlDataAdapter();
            // Rows from GetExtraPaySets land in a table named EXTRA_PAY_SETS rather than the
            // default "Table".
            dataAdapter.TableMappings.Add("Table", "EXTRA_PAY_SETS");
        }
        #endregion


        #region Private methods

        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            if (this.selectCommand == null) //create command if not exists
            {
                //create select command
                selectCommand = new SqlCommand("[GetExtraPaySets]");
                selectCommand.CommandType = CommandType.StoredProcedure;
                // The select filter has no source column; GetExtraPaySets(int) sets it after the
                // command is fetched, and the no-argument overload leaves it as cleaning left it.
                selectCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4);
            }
            else //parameters already exist, clear it
            {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }
            
            selectCommand.Connection = conn;
            return this.selectCommand;
        }


        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
        {
          if (this.insertCommand == null) //create command if not exists
          {
            //create insert command
            insertCommand = new SqlCommand("[InsertExtraPaySets]");
            insertCommand.CommandType = CommandType.StoredProcedure;
            // On insert the procedure returns the new SET_ID through this output parameter, and
            // the adapter writes it back into the row.
            insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").Direction = ParameterDirection.Output;
            // NAME is sent as at most 50 characters and DESCRIPTION as at most 100.
            insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
            insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
          }
          else //parameters already exist, clear it
          {
            DataAccessHelper.CleanCommandParameters(insertCommand);
          }
          
          insertCommand.Connection = conn;
          insertCommand.Transaction = trans;
          return this.insertCommand;
        }


        private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (this.updateCommand == null) //create command if not exists
            {
                //create update command
                updateCommand = new SqlCommand("[UpdateExtraPaySets]");
                updateCommand.CommandType = CommandType.StoredProcedure;
                // The key comes from the original row version, so an edited SET_ID still updates
                // the row that was loaded.
                updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
                updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
            }
            else //parameters already exist, clear it
            {
                DataAccessHelper.CleanCommandParameters(updateCommand);
            }
            updateCommand.Connection = conn;
            updateCommand.Transaction = trans;
            return this.updateCommand;
        }

        private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (this.deleteCommand == null)
            {
                //create delete command
                deleteCommand = new SqlCommand("[DeleteExtraPaySets]");
                deleteCommand.CommandType = CommandType.StoredProcedure;
                // The delete procedure identifies the set only by SET_ID, taken from the row's
                // SET_ID column during an adapter update.
                deleteCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
            }
            else //parameters already exist, clear it
            {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }
            
            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;
            return this.deleteCommand;
        }

        #endregion

        #region Public methods

        public ExtraPaySets GetExtraPaySets()
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            ExtraPaySets extrapaysets = new ExtraPaySets();
            dataAdapter.Fill(extrapaysets);
            return extrapaysets;
        }

        public ExtraPaySets GetExtraPaySets(int set_id)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            // Set after getSelectCommand because that call cleans the parameters of the cached
            // command first.
            dataAdapter.SelectCommand.Parameters[SET_ID_PARAM].Value = set_id;
            ExtraPaySets extrapaysets = new ExtraPaySets();
            dataAdapter.Fill(extrapaysets);
            return extrapaysets;
        }

        public void UpdateExtraPaySets(ExtraPaySets extrapaysets)
        {
            UpdateExtraPaySets(extrapaysets, null);
        }
        
        public void UpdateExtraPaySets(ExtraPaySets extrapaysets, SqlTransaction trans)
        {
            SqlConnection sqlcnn = null;
            // Without a transaction the instance connection is used; with one, its own connection,
            // so every command joins the caller's transaction.
            if ( trans == null )
                sqlcnn = conn;
            else
                sqlcnn = trans.Connection;
            //set commands
            dataAdapter.InsertCommand = getInsertCommand(sqlcnn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(sqlcnn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(sqlcnn, trans);

            DataHelper.UpdateSafely(dataAdapter, extrapaysets);
        }

        /// <summary>
        /// Deletes one extra pay set directly by id, opening the instance connection for the call
        /// and closing it in finally even if the procedure fails.
        /// </summary>
        public void DeleteExtraPaySets(int set_id)
        {
            //get delete command
            SqlCommand cmdDelete = getDeleteCommand(conn, null);
            //set parameters
            cmdDelete.Parameters[SET_ID_PARAM].Value = set_id;
            //execute stored procedure
            try
            {
                conn.Open();
                cmdDelete.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }
        #endregion


    }

	/// <summary>
	/// Handles terminal-to-department links, where each row is identified by the pair TERMINAL_ID
	/// and DEP_ID rather than by a single id.
	/// </summary>
	public class TerminalDepData
	{
		// Parameter names
		public const string TERMINAL_ID_ORIG_PARAM = "@TERMINAL_ID_ORIG";
		public const string DEP_ID_ORIG_PARAM = "@DEP_ID_ORIG";
		public const string TERMINAL_ID_PARAM = "@TERMINAL_ID";
		public const string DEP_ID_PARAM = "@DEP_ID";


		#region Class members
		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion


		#region Constructor
		public TerminalDepData()
		{
			dataAdapter = new SqlDataAdapter();
			// Fill places rows in a table named TERMINAL_DEPS.
			dataAdapter.TableMappings.Add("Table", "TERMINAL_DEPS");
		}
		#endregion


		#region Private methods

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (this.selectCommand == null) //create command if not exists
			{
				//create select command
				selectCommand = new SqlCommand("[GetTerminalDeps]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Only the terminal id filters the select; no department filter exists.
				selectCommand.Parameters.Add(TERMINAL_ID_PARAM, SqlDbType.Int, 4);
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			
			selectCommand.Connection = conn;
			return this.selectCommand;
		}


		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.insertCommand == null) //create command if not exists
			{
				//create insert command
				insertCommand = new SqlCommand("[InsertTerminalDeps]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Both key columns are plain inputs, since the link's identity is the pair the
				// caller supplies and nothing is generated.
				insertCommand.Parameters.Add(TERMINAL_ID_PARAM, SqlDbType.Int, 4, "TERMINAL_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return this.insertCommand;
		}


		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.updateCommand == null) //create command if not exists
			{
				//create update command
				updateCommand = new SqlCommand("[UpdateTerminalDeps]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original versions locate the existing link; for example a row loaded as (3,
				// 7) and edited to (3, 9) sends 3 and 7 here and 3 and 9 below.
				updateCommand.Parameters.Add(TERMINAL_ID_ORIG_PARAM, SqlDbType.Int, 4, "TERMINAL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(DEP_ID_ORIG_PARAM, SqlDbType.Int, 4, "DEP_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(TERMINAL_ID_PARAM, SqlDbType.Int, 4, "TERMINAL_ID");
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return this.updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.deleteCommand == null)
			{
				//create delete command
				deleteCommand = new SqlCommand("[DeleteTerminalDeps]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Both parts of the key are mapped so that an adapter delete removes exactly the
				// one link held in the row.
				deleteCommand.Parameters.Add(TERMINAL_ID_PARAM, SqlDbType.Int, 4, "TERMINAL_ID");
				deleteCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
			}
			else //parameters already exist, clear it
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return this.deleteCommand;
		}

		#endregion

		#region Public methods

		public TerminalDeps GetTerminalDeps()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			TerminalDeps terminalDeps = new TerminalDeps();
			dataAdapter.Fill(terminalDeps);
			return terminalDeps;
		}

		public TerminalDeps GetTerminalDeps(int terminal_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Set after getSelectCommand, which cleans the cached parameters before returning the
			// command.
			dataAdapter.SelectCommand.Parameters[TERMINAL_ID_PARAM].Value = terminal_id;
			TerminalDeps terminalDeps = new TerminalDeps();
			dataAdapter.Fill(terminalDeps);
			return terminalDeps;
		}

		public void UpdateTerminalDeps(TerminalDeps terminalDeps)
		{
			UpdateTerminalDeps(terminalDeps, null);
		}
		
		public void UpdateTerminalDeps(TerminalDeps terminalDeps, SqlTransaction trans)
		{
			SqlConnection sqlcnn = null;
			// A given transaction supplies the connection so that all three commands run inside
			// it; without one the instance connection is used.
			if ( trans == null )
				sqlcnn = conn;
			else
				sqlcnn = trans.Connection;
			//set commands
			dataAdapter.InsertCommand = getInsertCommand(sqlcnn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(sqlcnn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(sqlcnn, trans);

			DataHelper.UpdateSafely(dataAdapter, terminalDeps);
		}

		/// <summary>
		/// Removes one link given both parts of its key, running the delete procedure directly on
		/// the instance connection.
		/// </summary>
		public void DeleteTerminalDeps(int terminal_id, int dep_id)
		{
			//get delete command
			SqlCommand cmdDelete = getDeleteCommand(conn, null);
			//set parameters
			cmdDelete.Parameters[TERMINAL_ID_PARAM].Value = terminal_id;
			// Both values must be set, because the cached command may still hold values from an
			// earlier call after cleaning.
			cmdDelete.Parameters[DEP_ID_PARAM].Value = dep_id;
			//execute stored procedure
			try
			{
				conn.Open();
				cmdDelete.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
		
		/// <summary>
		/// Sets only the terminal parameter; the department parameter is sent as the cached command
		/// holds it after cleaning, and what the procedure does with that is decided inside the
		/// procedure.
		/// </summary>
		public void DeleteTerminalDeps(int terminal_id)
		{
			//get delete command
			SqlCommand cmdDelete = getDeleteCommand(conn, null);
			//set parameters
			cmdDelete.Parameters[TERMINAL_ID_PARAM].Value = terminal_id;
			//execute stored procedure
			try
			{
				// Opening here throws if the connection is already open, and the finally block
				// closes it even when the procedure fails.
				conn.Open();
				cmdDelete.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
		#endregion


	}

}
