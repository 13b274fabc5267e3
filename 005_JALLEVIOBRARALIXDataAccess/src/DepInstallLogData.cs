/*
 * Reads and writes install-log rows through four stored procedures, using one SqlDataAdapter and
 * four SqlCommand objects that each instance keeps. Each command is built on first use and then
 * reused, and its Connection and Transaction are set again on every call. Reads fill a new
 * DepInstallLog through the adapter. UpdateDepInstallLog attaches the insert, update and delete
 * commands to the adapter and sends the changed rows in one pass. DeleteDepInstallLog runs the
 * delete procedure directly for a single LOG_ID.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Summary description for DepInstallLogData.
	/// </summary>
	public class DepInstallLogData
	{
		// parameter constants
		public const string LOG_ID_PARAM = "@LOG_ID";
		public const string INSTALL_ID_PARAM = "@INSTALL_ID";
		public const string NOTE_PARAM = "@NOTE";
		public const string USER_PARAM = "@USER";
		public const string DATE_PARAM = "@DATE";
		public const string DEP_ID_PARAM = "@DEP_ID";

		// DB related members
		SqlCommand selectCommand = null;
		SqlCommand insertCommand = null;
		SqlCommand updateCommand = null;
		SqlCommand deleteCommand = null;
		SqlDataAdapter dataAdapter = null;
		/// <summary>
		/// Every call without a transaction uses this connection, so calls on one instance share it
		/// and must not overlap.
		/// </summary>
		SqlConnection conn = 
			new SqlConnection (Configuration.ConnectionString);

		// constructor
		public DepInstallLogData()
		{
			dataAdapter = new SqlDataAdapter();
			// Result sets come back under the default source name "Table", and this mapping routes
			// them into the DEP_INSTALL_LOG table of the filled object.
			dataAdapter.TableMappings.Add("Table", "DEP_INSTALL_LOG");
		}
	
		/// <summary>
		/// The command is created once, with only the department parameter. Later calls reuse the
		/// same object, so settings from an earlier call remain unless they are overwritten.
		/// </summary>
		private SqlCommand getSelectCommand (SqlConnection conn) 
		{
			// build the command object if not already built
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand ("[GetDepInstallLog]");

				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add (DEP_ID_PARAM, SqlDbType.Int, 4);
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			// The connection is assigned on every call rather than at creation, so the cached
			// command always follows the connection it is given.
			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getInsertCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand ("[InsertDepInstallLog]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// This is an output parameter mapped to LOG_ID, so after each insert the adapter
				// can copy the key produced by the procedure back into the new row.
				insertCommand.Parameters.Add (LOG_ID_PARAM, 
					SqlDbType.Int, 4, "LOG_ID").Direction = 
					ParameterDirection.Output;
				insertCommand.Parameters.Add (INSTALL_ID_PARAM, 
					SqlDbType.Int, 4, "INSTALL_ID");
				// Size 500 caps the NOTE value sent, and the USER parameter below is capped at 50.
				insertCommand.Parameters.Add (NOTE_PARAM, 
					SqlDbType.NVarChar, 500, "NOTE");
				insertCommand.Parameters.Add (USER_PARAM, 
					SqlDbType.NVarChar, 50, "USER");
				insertCommand.Parameters.Add (DATE_PARAM, 
					SqlDbType.DateTime, 8, "DATE");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			// A null trans clears any transaction left on the cached command by an earlier call.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
				updateCommand = new SqlCommand ("[UpdateDepInstallLog]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// LOG_ID is taken from the row's original version, so a row is located by the key
				// it was loaded with even if LOG_ID was edited in memory.
				updateCommand.Parameters.Add (LOG_ID_PARAM, 
					SqlDbType.Int, 4, "LOG_ID").SourceVersion = 
					DataRowVersion.Original;
				updateCommand.Parameters.Add (INSTALL_ID_PARAM, 
					SqlDbType.Int, 4, "INSTALL_ID");
				updateCommand.Parameters.Add (NOTE_PARAM, 
					SqlDbType.NVarChar, 500, "NOTE");
				updateCommand.Parameters.Add (USER_PARAM, 
					SqlDbType.NVarChar, 50, "USER");
				updateCommand.Parameters.Add (DATE_PARAM, 
					SqlDbType.DateTime, 8, "DATE");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}

		private SqlCommand getDeleteCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (deleteCommand == null) 
			{
				deleteCommand = new SqlCommand ("[DeleteDepInstallLog]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add (LOG_ID_PARAM, SqlDbType.Int, 4, "LOG_ID");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		#region methods
		public DepInstallLog GetDepInstallLog () 
		{
			// get the command object
			dataAdapter.SelectCommand = getSelectCommand (conn);

			// populate the ds
			DepInstallLog depInstallLog = new DepInstallLog ();
			// Fill opens the connection if it is closed and closes it again afterwards.
			dataAdapter.Fill (depInstallLog);

			// return the table
			return depInstallLog;
		}

		public DepInstallLog GetDepInstallLog (int departmentID) 
		{
			// get the command object
			dataAdapter.SelectCommand = getSelectCommand (conn);

			// turn the criteria into parameters for the command

			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value 
				= departmentID;

			// populate the ds
			DepInstallLog depInstallLog = new DepInstallLog();
			dataAdapter.Fill(depInstallLog);

			// return the table
			return depInstallLog;
		}

		public void UpdateDepInstallLog (DepInstallLog depinstalllog)
		{
			UpdateDepInstallLog (depinstalllog, null);
		}

		public void UpdateDepInstallLog (DepInstallLog depinstalllog, 
			SqlTransaction trans)
		{
			// get the command objects
			SqlConnection sqlConn = 
				(trans == null ? conn : trans.Connection);
			// Binding all three commands to one connection and transaction means every insert,
			// update and delete commits or rolls back together with the caller's other work.
			dataAdapter.InsertCommand = 
				getInsertCommand (sqlConn, trans);
			dataAdapter.UpdateCommand = 
				getUpdateCommand (sqlConn, trans);
			dataAdapter.DeleteCommand = 
				getDeleteCommand (sqlConn, trans);

			// update, have to use the update helper, because need to 
			// order by delete, update, and insert

			DataHelper.UpdateSafely (dataAdapter, depinstalllog);
		}

		/// <summary>
		/// Delete an element from the DepInstallLog table
		/// </summary>
		/// 

		public void DeleteDepInstallLog (int log_id)
		{
			SqlCommand cmd = 
				getDeleteCommand (conn, null);
			// This reuses the same cached delete command as the adapter, so it clears any
			// transaction a previous update set on it.
			cmd.Parameters[LOG_ID_PARAM].Value = log_id;

			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			} 
			finally 
			{
				// The connection closes even if the procedure throws, leaving it ready for the
				// next call.
				conn.Close();
			}
		}
		#endregion
	}
}
