/*
 * Reads and writes holiday edition rows through four stored procedures, using one adapter and four
 * commands that are cached per instance and reconfigured on each call. The read overloads fill a
 * new HolidayEditions table, and the keyed overload sets @EDITION_ID first. UpdateHolidayEditions
 * binds the insert, update and delete commands to the instance's connection or to the caller's
 * transaction before passing the adapter to DataHelper.UpdateSafely. DeleteHolidayEditions opens
 * the connection itself, runs the delete procedure for one key, and closes it again.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common.Data;


namespace JALLEVIO.BRARALIX.DataAccess
{	
	/// <summary>
	/// Data access class for the HOLIDAY_EDITIONS table.
	/// </summary>
	public class HolidayEditionData
	{
		/// <summary>
		/// These names must match the names used in the Parameters lookups below.
		/// </summary>
		public const string EDITION_ID_PARAM = "@EDITION_ID";
	    public const string START_DATE_PARAM = "@START_DATE";
	    public const string END_DATE_PARAM = "@END_DATE";
	    public const string DESCRIPTION_PARAM = "@DESCRIPTION";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
	
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// The default connection. Reads and the methods that take no transaction run on it, and it
		/// is closed again after each call.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public HolidayEditionData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the default source table name "Table" to HOLIDAY_EDITIONS for both filling and
			// updating.
			dataAdapter.TableMappings.Add("Table","HOLIDAY_EDITIONS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// The command is built once; later calls reuse it after
			// DataAccessHelper.CleanCommandParameters, and the connection is rebound each time.
			if (selectCommand == null)
			{
				const string selectCommandString = "[GetHolidayEditions]";
					 
				selectCommand= new SqlCommand(selectCommandString);
				selectCommand.CommandType = CommandType.StoredProcedure;
			    // This parameter has no source column because only the keyed GetHolidayEditions
			    // overload sets it, by hand.
			    selectCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4);
			}
			else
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
				const string InsertCommandString = "[InsertHolidayEditions]";

				insertCommand = new SqlCommand(InsertCommandString);
				insertCommand.CommandType = CommandType.StoredProcedure;
			    // The key is an output value: the procedure returns it, and through the
			    // "EDITION_ID" source column the adapter stores it in the new row.
			    insertCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID").Direction = ParameterDirection.Output;
			    insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
			    insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			    insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
		
			insertCommand.Connection = conn;
			// The transaction is null for standalone use; otherwise conn arrives as
			// trans.Connection, which the transaction requires.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				const string UpdateCommandString = "[UpdateHolidayEditions]";

				updateCommand = new SqlCommand(UpdateCommandString);
				updateCommand.CommandType = CommandType.StoredProcedure;
			    // Sends the row's original key, so the procedure still finds the stored row if
			    // EDITION_ID was changed in memory.
			    updateCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID").SourceVersion = DataRowVersion.Original;
			    updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
			    updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			    updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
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
				const string DeleteCommandString = "[DeleteHolidayEditions]";

				deleteCommand = new SqlCommand(DeleteCommandString);
				deleteCommand.CommandType = CommandType.StoredProcedure;
			    // Bound to the "EDITION_ID" column for adapter deletes; DeleteHolidayEditions sets
			    // its value directly.
			    deleteCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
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
        /// Retrieves all rows from the HOLIDAY_EDITIONS table.
        /// </summary>
        public HolidayEditions GetHolidayEditions()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			HolidayEditions dataTable = new HolidayEditions();
			dataAdapter.Fill(dataTable);

			return dataTable;
		}

		/// <summary>
        /// Retrieves specific rows from the HOLIDAY_EDITIONS table according to the primary key.
        /// </summary>
        public HolidayEditions GetHolidayEditions(int edition_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
		    // Example: GetHolidayEditions(3) sends @EDITION_ID = 3, and the returned table holds
		    // only the rows the procedure yields for it.
		    dataAdapter.SelectCommand.Parameters[EDITION_ID_PARAM].Value = edition_id;

			HolidayEditions dataTable = new HolidayEditions();
			dataAdapter.Fill(dataTable);

			return dataTable;
		}

		/// <summary>
        /// Updates the database with all the changes made to HolidayEditions.
        /// </summary>
		public void UpdateHolidayEditions(HolidayEditions holidayEditions)
		{
            UpdateHolidayEditions(holidayEditions, null);
		}

		/// <summary>
        /// Updates the database with all the changes made to HolidayEditions.
        /// </summary>
        public void UpdateHolidayEditions(HolidayEditions holidayEditions, SqlTransaction trans)
        {
            // Commands must share the transaction's own connection, so this.conn is used only when
            // trans is null.
            SqlConnection conn = trans == null ? this.conn : trans.Connection;

			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// Sending the changed rows, and any error handling, are left to
			// DataHelper.UpdateSafely with the commands set above.
			DataHelper.UpdateSafely(dataAdapter, holidayEditions);
		}

		/// <summary>
        /// Deletes a row from the HOLIDAY_EDITIONS table.
        /// </summary>
        public void DeleteHolidayEditions(int edition_id)
		{
			// The null transaction keeps this delete outside any caller transaction, always on the
			// instance's connection.
			SqlCommand cmd = getDeleteCommand(conn, null);
            cmd.Parameters[EDITION_ID_PARAM].Value = edition_id;

			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// Closes even when the procedure throws, leaving the connection closed for later
				// fills.
				conn.Close();
			}
		}
	}
}
