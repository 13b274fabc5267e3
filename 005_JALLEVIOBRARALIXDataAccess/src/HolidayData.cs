/*
 * Reads and writes holiday rows through four stored procedures, using one SqlDataAdapter and four
 * SqlCommand objects that are built on first use and then cached for the life of the instance. The
 * three read overloads bind the select command to the instance's own connection, optionally set
 * @ID or @COUNTRY_CODE, and fill a new Holidays table. UpdateHolidays binds the insert, update and
 * delete commands to either that connection or the caller's transaction, then hands adapter and
 * table to DataHelper.UpdateSafely. DeleteHolidays runs the delete procedure directly for one key.
 * Because commands and adapter are shared fields, every public call reassigns connection,
 * transaction and parameter values before use.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{	
	/// <summary>
	/// Data access class for the HOLIDAYS table.
	/// </summary>
	public class HolidayData
	{
		/// <summary>
		/// Parameter names shared by all four commands; lookups such as Parameters[ID_PARAM] only
		/// work if these strings match the names used when the parameters were added.
		/// </summary>
		public const string ID_PARAM = "@ID";
	    public const string EDITION_ID_PARAM = "@EDITION_ID";
	    public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
	    public const string NAME_PARAM = "@NAME";
	    public const string NAME_EN_PARAM = "@NAME_EN";
	    public const string TYPE_PARAM = "@TYPE";
	    public const string FROM_TIME_PARAM = "@FROM_TIME";
	    public const string MONTH_PARAM = "@MONTH";
	    public const string DAY_PARAM = "@DAY";
	    public const string DAY_COUNT_PARAM = "@DAY_COUNT";
	    public const string RELATIVE_TO_PARAM = "@RELATIVE_TO";
	    public const string DAYS_TO_ADD_PARAM = "@DAYS_TO_ADD";
	    public const string TO_MONTH_PARAM = "@TO_MONTH";
	    public const string TO_DAY_PARAM = "@TO_DAY";
		public const string DAY_OF_WEEK_PARAM = "@DAY_OF_WEEK";
	    public const string MOVE_TO_WORKDAY_PARAM = "@MOVE_TO_WORKDAY";
	    public const string PAY_MODE_PARAM = "@PAY_MODE";

		/// <summary>
		/// Null until the matching get method first runs; after that the same command, with its
		/// parameter list, is reused by every call on this instance.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
	
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// Used by the reads and by the paths that have no transaction. Fill opens and closes it
		/// when it is closed, and DeleteHolidays closes it in a finally block, so it sits closed
		/// between calls.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public HolidayData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to HOLIDAYS, so fills and
			// updates resolve to the typed table's name.
			dataAdapter.TableMappings.Add("Table","HOLIDAYS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				const string selectCommandString = "[GetHolidays]";
					 
				selectCommand= new SqlCommand(selectCommandString);
				selectCommand.CommandType = CommandType.StoredProcedure;
			    // No source columns are given here, because these values are set by hand: @ID by
			    // the int overload and @COUNTRY_CODE by the string overload.
			    selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
			    selectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.Char, 2);
			}
			else
			{
				// A reused command goes through DataAccessHelper.CleanCommandParameters before it
				// is handed out again, so whatever an earlier call left on it is handled there.
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				const string InsertCommandString = "[InsertHolidays]";

				insertCommand = new SqlCommand(InsertCommandString);
				insertCommand.CommandType = CommandType.StoredProcedure;
			    // Output direction: the procedure supplies the new key, and the "ID" source column
			    // lets the adapter write it back into the inserted row when it runs this command.
			    insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
			    insertCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
			    insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				insertCommand.Parameters.Add(NAME_EN_PARAM, SqlDbType.NVarChar, 100, "NAME_EN");
				insertCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 1, "TYPE");
				insertCommand.Parameters.Add(FROM_TIME_PARAM, SqlDbType.NVarChar, 5, "FROM_TIME");
			    insertCommand.Parameters.Add(MONTH_PARAM, SqlDbType.TinyInt, 3, "MONTH");
			    insertCommand.Parameters.Add(DAY_PARAM, SqlDbType.TinyInt, 3, "DAY");
			    insertCommand.Parameters.Add(DAY_COUNT_PARAM, SqlDbType.TinyInt, 3, "DAY_COUNT");
				insertCommand.Parameters.Add(RELATIVE_TO_PARAM, SqlDbType.NVarChar, 1, "RELATIVE_TO");
			    insertCommand.Parameters.Add(DAYS_TO_ADD_PARAM, SqlDbType.SmallInt, 2, "DAYS_TO_ADD");
			    insertCommand.Parameters.Add(TO_MONTH_PARAM, SqlDbType.TinyInt, 3, "TO_MONTH");
			    insertCommand.Parameters.Add(TO_DAY_PARAM, SqlDbType.TinyInt, 3, "TO_DAY");
				insertCommand.Parameters.Add(DAY_OF_WEEK_PARAM, SqlDbType.TinyInt, 3, "DAY_OF_WEEK");
			    insertCommand.Parameters.Add(MOVE_TO_WORKDAY_PARAM, SqlDbType.Bit, 1, "MOVE_TO_WORKDAY");
			    insertCommand.Parameters.Add(PAY_MODE_PARAM, SqlDbType.NVarChar, 10, "PAY_MODE");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
		
			// When trans is null the command runs outside any transaction; otherwise
			// UpdateHolidays passes trans.Connection as conn, so the connection and the
			// transaction always belong together.
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				const string UpdateCommandString = "[UpdateHolidays]";

				updateCommand = new SqlCommand(UpdateCommandString);
				updateCommand.CommandType = CommandType.StoredProcedure;
			    // Original row version: the key sent is the value the row was loaded with, so a
			    // row whose ID was edited in memory is still matched by its stored key.
			    updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
			    updateCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
			    updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				updateCommand.Parameters.Add(NAME_EN_PARAM, SqlDbType.NVarChar, 100, "NAME_EN");
				updateCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 1, "TYPE");
				updateCommand.Parameters.Add(FROM_TIME_PARAM, SqlDbType.NVarChar, 5, "FROM_TIME");
			    updateCommand.Parameters.Add(MONTH_PARAM, SqlDbType.TinyInt, 3, "MONTH");
			    updateCommand.Parameters.Add(DAY_PARAM, SqlDbType.TinyInt, 3, "DAY");
			    updateCommand.Parameters.Add(DAY_COUNT_PARAM, SqlDbType.TinyInt, 3, "DAY_COUNT");
				updateCommand.Parameters.Add(RELATIVE_TO_PARAM, SqlDbType.NVarChar, 1, "RELATIVE_TO");
			    updateCommand.Parameters.Add(DAYS_TO_ADD_PARAM, SqlDbType.SmallInt, 2, "DAYS_TO_ADD");
			    updateCommand.Parameters.Add(TO_MONTH_PARAM, SqlDbType.TinyInt, 3, "TO_MONTH");
			    updateCommand.Parameters.Add(TO_DAY_PARAM, SqlDbType.TinyInt, 3, "TO_DAY");
				updateCommand.Parameters.Add(DAY_OF_WEEK_PARAM, SqlDbType.TinyInt, 3, "DAY_OF_WEEK");
			    updateCommand.Parameters.Add(MOVE_TO_WORKDAY_PARAM, SqlDbType.Bit, 1, "MOVE_TO_WORKDAY");
			    updateCommand.Parameters.Add(PAY_MODE_PARAM, SqlDbType.NVarChar, 10, "PAY_MODE");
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
				const string DeleteCommandString = "[DeleteHolidays]";

				deleteCommand = new SqlCommand(DeleteCommandString);
				deleteCommand.CommandType = CommandType.StoredProcedure;
			    // The "ID" source column serves the adapter path, while DeleteHolidays sets this
			    // value by hand.
			    deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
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
        /// Retrieves all rows from the HOLIDAYS table.
        /// </summary>
        public Holidays GetHolidays()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			Holidays dataTable = new Holidays();
			dataAdapter.Fill(dataTable);

			return dataTable;
		}

        public Holidays GetHolidays(int id)
        {
            // Example: GetHolidays(12) sets @ID to 12 on the cached select command, and the result
            // holds only what [GetHolidays] returns for that value.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

            Holidays dataTable = new Holidays();
            dataAdapter.Fill(dataTable);

            return dataTable;
        }

        public Holidays GetHolidays(string countryCode)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            // Passed as given; the select command declares this parameter as Char of length 2,
            // which differs from the NVarChar type used for writes.
            dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;

            Holidays dataTable = new Holidays();
            dataAdapter.Fill(dataTable);

            return dataTable;
        }


		/// <summary>
        /// Updates the database with all the changes made to Holidays.
        /// </summary>
		public void UpdateHolidays(Holidays holidays)
		{
            // A null transaction selects the instance's own connection in the overload below.
            UpdateHolidays(holidays, null);
		}

		/// <summary>
        /// Updates the database with all the changes made to Holidays.
        /// </summary>
        public void UpdateHolidays(Holidays holidays, SqlTransaction trans)
        {
            // With a transaction, its connection is used instead of this.conn, so all three
            // commands run inside the caller's transaction.
            SqlConnection conn = trans == null ? this.conn : trans.Connection;

			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// Which rows are sent, and how errors are handled, is decided by
			// DataHelper.UpdateSafely using the three commands set just above.
			DataHelper.UpdateSafely(dataAdapter, holidays);
		}

		/// <summary>
        /// Deletes a row from the HOLIDAYS table.
        /// </summary>
        public void DeleteHolidays(int id)
		{
			// Passing null means this path always uses the instance's connection and never joins a
			// caller's transaction.
			SqlCommand cmd = getDeleteCommand(conn, null);
            cmd.Parameters[ID_PARAM].Value = id;

			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// Runs even when ExecuteNonQuery throws, so the shared connection is left closed
				// for the next Fill or delete.
				conn.Close();
			}
		}
	}
}
