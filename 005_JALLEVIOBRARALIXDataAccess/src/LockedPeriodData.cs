/*
 * Reads and writes locked period rows through four stored procedures. It keeps one adapter and
 * four commands per instance; each command is built on first use and reconfigured on later calls.
 * The read overloads fill a new LockedPeriods table, the keyed one after setting @LOCK_ID.
 * UpdateLockedPeriods binds the write commands to the instance's connection or to a caller's
 * transaction and defers to DataHelper.UpdateSafely. DeleteLockedPeriods runs the delete procedure
 * directly for one key.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{	
	/// <summary>
	/// Data access class for the LOCKED_PERIODS table.
	/// </summary>
	public class LockedPeriodData
	{
		/// <summary>
		/// Lookups such as Parameters[LOCK_ID_PARAM] depend on these strings matching the names the
		/// parameters were added with.
		/// </summary>
		public const string LOCK_ID_PARAM = "@LOCK_ID";
	    public const string DEP_ID_PARAM = "@DEP_ID";
	    public const string START_DATE_PARAM = "@START_DATE";
	    public const string END_DATE_PARAM = "@END_DATE";
	    public const string LOCK_TYPE_PARAM = "@LOCK_TYPE";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
	
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// The connection used whenever no transaction is supplied. Fill and the delete method both
		/// leave it closed afterwards.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public LockedPeriodData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default "Table" name to LOCKED_PERIODS so fills and updates use
			// the typed table's name.
			dataAdapter.TableMappings.Add("Table","LOCKED_PERIODS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				const string selectCommandString = "[GetLockedPeriods]";
					 
				selectCommand= new SqlCommand(selectCommandString);
				selectCommand.CommandType = CommandType.StoredProcedure;
			    // No source column; only the keyed GetLockedPeriods overload gives it a value.
			    selectCommand.Parameters.Add(LOCK_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				// Every reuse of the cached command passes it through
				// DataAccessHelper.CleanCommandParameters before new values are set.
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				const string InsertCommandString = "[InsertLockedPeriods]";

				insertCommand = new SqlCommand(InsertCommandString);
				insertCommand.CommandType = CommandType.StoredProcedure;
			    // Marked Output so the procedure's assigned key flows back, via the "LOCK_ID"
			    // source column, into the row the adapter inserted.
			    insertCommand.Parameters.Add(LOCK_ID_PARAM, SqlDbType.Int, 4, "LOCK_ID").Direction = ParameterDirection.Output;
			    insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
			    insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
			    insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			    insertCommand.Parameters.Add(LOCK_TYPE_PARAM, SqlDbType.Int, 4, "LOCK_TYPE");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
		
			insertCommand.Connection = conn;
			// Null outside a transaction; within one, conn is trans.Connection, keeping the
			// command's connection and transaction consistent.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				const string UpdateCommandString = "[UpdateLockedPeriods]";

				updateCommand = new SqlCommand(UpdateCommandString);
				updateCommand.CommandType = CommandType.StoredProcedure;
			    // The original row version supplies the key, so an in-memory change to LOCK_ID
			    // does not redirect the update to another row.
			    updateCommand.Parameters.Add(LOCK_ID_PARAM, SqlDbType.Int, 4, "LOCK_ID").SourceVersion = DataRowVersion.Original;
			    updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
			    updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
			    updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			    updateCommand.Parameters.Add(LOCK_TYPE_PARAM, SqlDbType.Int, 4, "LOCK_TYPE");
			}
			else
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
				const string DeleteCommandString = "[DeleteLockedPeriods]";

				deleteCommand = new SqlCommand(DeleteCommandString);
				deleteCommand.CommandType = CommandType.StoredProcedure;
			    // The source column serves adapter deletes; DeleteLockedPeriods fills the value by
			    // hand instead.
			    deleteCommand.Parameters.Add(LOCK_ID_PARAM, SqlDbType.Int, 4, "LOCK_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		/// <summary>
        /// Retrieves all rows from the LOCKED_PERIODS table.
        /// </summary>
        public LockedPeriods GetLockedPeriods()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			LockedPeriods dataTable = new LockedPeriods();
			dataAdapter.Fill(dataTable);

			return dataTable;
		}

		/// <summary>
        /// Retrieves specific rows from the LOCKED_PERIODS table according to the primary key.
        /// </summary>
        public LockedPeriods GetLockedPeriods(int lock_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
		    // Example: GetLockedPeriods(40) sets @LOCK_ID to 40 before Fill, so only that key's
		    // rows come back.
		    dataAdapter.SelectCommand.Parameters[LOCK_ID_PARAM].Value = lock_id;

			LockedPeriods dataTable = new LockedPeriods();
			dataAdapter.Fill(dataTable);

			return dataTable;
		}

		/// <summary>
        /// Updates the database with all the changes made to LockedPeriods.
        /// </summary>
		public void UpdateLockedPeriods(LockedPeriods lockedperiods)
		{
            UpdateLockedPeriods(lockedperiods, null);
		}

		/// <summary>
        /// Updates the database with all the changes made to LockedPeriods.
        /// </summary>
        public void UpdateLockedPeriods(LockedPeriods lockedperiods, SqlTransaction trans)
        {
            // Using the transaction's connection lets the insert, update and delete commands take
            // part in the caller's transaction.
            SqlConnection conn = trans == null ? this.conn : trans.Connection;

			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// DataHelper.UpdateSafely decides how the pending changes in lockedperiods are sent
			// through the three commands.
			DataHelper.UpdateSafely(dataAdapter, lockedperiods);
		}

		/// <summary>
        /// Deletes a row from the LOCKED_PERIODS table.
        /// </summary>
        public void DeleteLockedPeriods(int lock_id)
		{
			// Always runs on the instance's connection with no transaction.
			SqlCommand cmd = getDeleteCommand(conn, null);
            cmd.Parameters[LOCK_ID_PARAM].Value = lock_id;

			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// Runs after a failed ExecuteNonQuery too, so the connection does not stay open.
				conn.Close();
			}
		}
	}
}
