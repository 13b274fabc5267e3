/*
 * Reads and writes terminal rows and reads terminal messages through stored procedures, all
 * through one SqlDataAdapter per instance. Five commands are created on first use and cached: one
 * select for terminals, one select for messages and three write commands. The Get methods swap the
 * adapter's SelectCommand to the one they need, fill in ids or dates, and fill a new Terminals or
 * TerminalMsgs. UpdateTerminals binds the write commands to one connection and an optional
 * transaction and passes the adapter to DataHelper.UpdateSafely. DeleteTerminals runs the delete
 * procedure directly for a single id.
 */
namespace JALLEVIO.BRARALIX.DataAccess {
	using System;
	using JALLEVIO.BRARALIX.Common.Data;
	using System.Data;
	using System.Data.SqlClient;

	public class TerminalData {
		public const string ID_PARAM = "@ID";
		public const string NAME_PARAM = "@NAME";
		public const string NOTE_PARAM = "@NOTE";
		public const string ADDRESS_PARAM = "@ADDRESS";
		public const string TYPE_PARAM = "@TYPE";
		public const string REP_TERMINALS_PARAM = "@REP_TERMINALS";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string WEB_LICENSE_KEY_PARAM = "@WEB_LICENSE_KEY";

		public TerminalData() {
			dataAdapter = new SqlDataAdapter();
			// Sends the adapter's default "Table" result to the table named TERMINALS.
			dataAdapter.TableMappings.Add("Table", "TERMINALS");
		}

		#region DataAccessCommand Helper Functions

		private SqlCommand getSelectCommand(SqlConnection conn) {
			if (selectCommand == null) {
				selectCommand = new SqlCommand("[GetTerminals]");
				selectCommand.CommandType=CommandType.StoredProcedure;

				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int,4);

			} else {
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection=conn;
			return selectCommand;
		}

		/// <summary>
		/// A second cached select, for terminal messages, with start and end DateTime parameters.
		/// It shares the adapter with the terminal select, so each Get call must set SelectCommand
		/// again, as the methods below do.
		/// </summary>
		private SqlCommand getSelectMsgsCommand(SqlConnection conn) {
			if (selectMsgsCommand == null) {
				selectMsgsCommand = new SqlCommand("[GetTerminalMsgs]");
				selectMsgsCommand.CommandType = CommandType.StoredProcedure;

				selectMsgsCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8);
				selectMsgsCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8);
			} else {
				DataAccessHelper.CleanCommandParameters(selectMsgsCommand);
			}
			selectMsgsCommand.Connection = conn;
			return selectMsgsCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
			if (insertCommand == null) {
				insertCommand = new SqlCommand("[InsertTerminals]");
				insertCommand.CommandType=CommandType.StoredProcedure;

				// Output parameter. After an insert, the ID returned by the procedure is copied
				// back into the row's ID column, because UpdatedRowSource defaults to Both.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4,"ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 128, "NOTE");
				insertCommand.Parameters.Add(ADDRESS_PARAM, SqlDbType.NVarChar, 200, "ADDRESS");
				insertCommand.Parameters.Add(TYPE_PARAM, SqlDbType.TinyInt, 3, "TYPE");
				// The text parameters have fixed declared lengths: 50 for NAME, 128 for NOTE, 200
				// for ADDRESS and WEB_LICENSE_KEY, and 512 for REP_TERMINALS.
				insertCommand.Parameters.Add(REP_TERMINALS_PARAM, SqlDbType.NVarChar, 512, "REP_TERMINALS");
				insertCommand.Parameters.Add(WEB_LICENSE_KEY_PARAM, SqlDbType.NVarChar, 200, "WEB_LICENSE_KEY");
			} else {
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommand == null) {
				updateCommand = new SqlCommand("[UpdateTerminals]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				// The row is located by its Original ID, while the other six columns carry their
				// current values.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 128, "NOTE");
				updateCommand.Parameters.Add(ADDRESS_PARAM, SqlDbType.NVarChar, 200, "ADDRESS");
				updateCommand.Parameters.Add(TYPE_PARAM, SqlDbType.TinyInt, 3, "TYPE");
				updateCommand.Parameters.Add(REP_TERMINALS_PARAM, SqlDbType.NVarChar, 512, "REP_TERMINALS");
				updateCommand.Parameters.Add(WEB_LICENSE_KEY_PARAM, SqlDbType.NVarChar, 200, "WEB_LICENSE_KEY");
			} else {
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
			if (deleteCommand == null) {
				deleteCommand = new SqlCommand("[DeleteTerminals]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
			}else {
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}

		#endregion


		public Terminals GetTerminals() {
			dataAdapter.SelectCommand = getSelectCommand(conn);

			Terminals terminals = new Terminals();
			dataAdapter.Fill(terminals);
			return terminals;
		}

		public Terminals GetTerminals(int id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

			Terminals terminals = new Terminals();
			dataAdapter.Fill(terminals);
			return terminals;
		}

		/// <summary>
		/// Neither date is assigned, and the result is built with TerminalMsgs' parameterless
		/// constructor.
		/// </summary>
		public TerminalMsgs GetTerminalMsgs() {
			dataAdapter.SelectCommand = getSelectMsgsCommand(conn);
			
			TerminalMsgs tms = new TerminalMsgs();
			dataAdapter.Fill(tms);
			return tms;
		}

		/// <summary>
		/// The same two dates go to the procedure parameters and to the TerminalMsgs constructor.
		/// </summary>
		public TerminalMsgs GetTerminalMsgs(DateTime startDate, DateTime endDate) {
			dataAdapter.SelectCommand = getSelectMsgsCommand(conn);
			
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;

			TerminalMsgs tms = new TerminalMsgs(startDate,endDate);
			dataAdapter.Fill(tms);
			return tms;
		}

		public void UpdateTerminals(Terminals terminals) {
			UpdateTerminals(terminals,null);
		}

		/// <summary>
		/// Uses the transaction's connection when one is given, so the inserts, updates and deletes
		/// commit or roll back with it. Otherwise it uses the instance connection.
		/// </summary>
		public void UpdateTerminals(Terminals terminals,SqlTransaction trans) {
			SqlConnection currentConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(currentConn,trans);
			dataAdapter.UpdateCommand = getUpdateCommand(currentConn,trans);
			dataAdapter.DeleteCommand = getDeleteCommand(currentConn,trans);
			DataHelper.UpdateSafely(dataAdapter,terminals);
		}

		/// <summary>
		/// Unlike Fill, ExecuteNonQuery needs an open connection, so it is opened here and closed
		/// in finally. No transaction is attached.
		/// </summary>
		public void DeleteTerminals(int id) { //Paradigm free. Use with care!!
			SqlCommand deleteCmd = getDeleteCommand(conn,null);
			deleteCmd.Parameters[ID_PARAM].Value	= id;
			try {
				conn.Open();
				deleteCmd.ExecuteNonQuery();
			}
			finally {
				conn.Close();
			}
		}

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		/// <summary>
		/// Cached like the other commands, but used only by the two GetTerminalMsgs overloads.
		/// </summary>
		private SqlCommand selectMsgsCommand;

		SqlDataAdapter dataAdapter;

		SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);
	}
}
