/*
 * Writes security log entries to SQL Server by attaching one cached [Sec_InsertTrace] command to a
 * shared SqlDataAdapter and passing a SecLog set to DataHelper.UpdateSafely. Only an insert
 * command is defined, so this is the only path the class offers. The command is built once, passed
 * through DataAccessHelper.CleanCommandParameters when reused, and rebound on each call to either
 * the instance connection or the connection of the caller's transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{

	public class SecLogData
	{
		#region Public Constants
		public const string EVENT_ID_PARAM = "@Event_ID";
		public const string APP_ID_PARAM = "@app_ID";
		public const string LOGIN_ID_PARAM = "@Login_ID";
		public const string TYPE_PARAM = "@Type";
		public const string MODULE_PARAM = "@Module";
		public const string COMPUTER_PARAM = "@Computer";
		public const string IP_PARAM = "@IP";
		public const string DESCRIPTION_PARAM = "@Description";
		public const string DATETIME_PARAM = "@DateTime";
		#endregion
		#region Private Member variables
		private SqlCommand insertCommand;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion

		public SecLogData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source name "Table" to SEC_LOGS, so the update works
			// against that table.
			dataAdapter.TableMappings.Add("Table", "SEC_LOGS");
		}

		#region Private methods
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[Sec_InsertTrace]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Event_ID is an output parameter mapped to its column, so the adapter writes the
				// key returned by the procedure back into each inserted row.
				insertCommand.Parameters.Add(SecLogData.EVENT_ID_PARAM, SqlDbType.Int, 4, "Event_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(SecLogData.APP_ID_PARAM, SqlDbType.NVarChar, 10, "app_ID");
				insertCommand.Parameters.Add(SecLogData.LOGIN_ID_PARAM, SqlDbType.NVarChar, 50, "Login_ID");
				insertCommand.Parameters.Add(SecLogData.TYPE_PARAM, SqlDbType.NVarChar, 50, "Type");
				insertCommand.Parameters.Add(SecLogData.MODULE_PARAM, SqlDbType.NVarChar, 50, "Module");
				insertCommand.Parameters.Add(SecLogData.COMPUTER_PARAM, SqlDbType.NVarChar, 50, "Computer");
				insertCommand.Parameters.Add(SecLogData.IP_PARAM, SqlDbType.NVarChar, 50, "IP");
				// NText with Int32.MaxValue as the size leaves Description effectively unbounded,
				// unlike the other text fields, which are sized at 50 or 10.
				insertCommand.Parameters.Add(SecLogData.DESCRIPTION_PARAM, SqlDbType.NText, Int32.MaxValue, "Description");
				insertCommand.Parameters.Add(SecLogData.DATETIME_PARAM, SqlDbType.DateTime, 8, "DateTime");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}
		#endregion
		
		#region Methods used externally

		public void UpdateSecLog(SecLog seclog)
		{
			this.UpdateSecLog(seclog, null);
		}

		public void UpdateSecLog(SecLog seclog, SqlTransaction trans)
		{
			// A given transaction supplies its own connection, so the insert enlists in it;
			// otherwise the instance connection is used.
			SqlConnection sqlConn = trans == null?conn:trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(sqlConn, trans);
			DataHelper.UpdateSafely(dataAdapter, seclog);
		}

		#endregion
	}
}
