/*
 * Loads and saves absence alarm rows through stored procedures. One SqlDataAdapter is shared with
 * four commands (select, insert, update, delete), each built on first use, cached in a field and
 * rebound to a connection and optional transaction on every call. Reads fill a fresh AbsenceAlarms
 * through GetAbsenceAlarms. UpdateAbsenceAlarms installs the three change commands and hands the
 * adapter to DataHelper.UpdateSafely, while DeleteAbsenceAlarms runs the delete procedure directly
 * for one ID. Because each call rewires this shared instance state, one instance should serve one
 * call at a time.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class AbsenceAlarmData
	{
		public const string ID_PARAM = "@ID";
		public const string ABSENCE_ID_PARAM = "@ABSENCE_ID";
		public const string DEF_ID_PARAM = "@DEF_ID";
		public const string HANDLED_BY_PARAM = "@HANDLED_BY";
		public const string HANDLED_DATE_PARAM = "@HANDLED_DATE";
		public const string NOTE_PARAM = "@NOTE";
		public const string ABSENCE_ID_LIST_PARAM = "@ABSENCE_ID_LIST";

		/// <summary>
		/// One connection per instance, used for reads and for writes made without a transaction.
		/// Only DeleteAbsenceAlarms opens it explicitly; Fill opens and closes it itself when it
		/// finds it closed.
		/// </summary>
		private SqlConnection conn = new SqlConnection( JALLEVIO.BRARALIX.Common.Configuration.ConnectionString );

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;

		public AbsenceAlarmData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to ABSENCE_ALARMS, so filled
			// rows land in that table rather than in one named "Table".
			dataAdapter.TableMappings.Add("Table", "ABSENCE_ALARMS");
		}

		/// <summary>
		/// Builds the command once and later reuses it after
		/// DataAccessHelper.CleanCommandParameters. Every call rebinds it to the given connection,
		/// which here is the parameter, not the field of the same name.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetAbsenceAlarms]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The ID list is sent as VarChar with a size of 512, and a longer string is
				// truncated to that size when sent.
				selectCommand.Parameters.Add(ABSENCE_ID_LIST_PARAM, SqlDbType.VarChar, 512);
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
				insertCommand = new SqlCommand("[InsertAbsenceAlarms]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// Output parameter bound to the ID column: after each inserted row, the adapter
				// copies the key returned by the procedure back into that row's ID, so later
				// updates and deletes of the row carry the stored key.
				SqlParameter idParam = insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				idParam.Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(ABSENCE_ID_PARAM, SqlDbType.Int, 4, "ABSENCE_ID");
				insertCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4, "DEF_ID");
				insertCommand.Parameters.Add(HANDLED_BY_PARAM, SqlDbType.NVarChar, 50, "HANDLED_BY");
				insertCommand.Parameters.Add(HANDLED_DATE_PARAM, SqlDbType.DateTime, 8, "HANDLED_DATE");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 512, "NOTE");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			// A null trans runs the command outside any transaction. A non-null one must belong to
			// conn, which UpdateAbsenceAlarms ensures by passing trans.Connection.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateAbsenceAlarms]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				SqlParameter idParam = updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				// Takes the key from the row's original version, so the procedure targets the
				// stored row even if ID was edited in memory.
				idParam.SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(ABSENCE_ID_PARAM, SqlDbType.Int, 4, "ABSENCE_ID");
				updateCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4, "DEF_ID");
				updateCommand.Parameters.Add(HANDLED_BY_PARAM, SqlDbType.NVarChar, 50, "HANDLED_BY");
				updateCommand.Parameters.Add(HANDLED_DATE_PARAM, SqlDbType.DateTime, 8, "HANDLED_DATE");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 512, "NOTE");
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
				deleteCommand = new SqlCommand("[DeleteAbsenceAlarms]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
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

		public AbsenceAlarms GetAbsenceAlarms()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			AbsenceAlarms absenceAlarms = new AbsenceAlarms();
			dataAdapter.Fill(absenceAlarms);
			return absenceAlarms;
		}
		public AbsenceAlarms GetAbsenceAlarms(string absenceIDList)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[ABSENCE_ID_LIST_PARAM].Value = absenceIDList;
			AbsenceAlarms absenceAlarms = new AbsenceAlarms();
			dataAdapter.Fill(absenceAlarms);
			return absenceAlarms;
		}

		public void UpdateAbsenceAlarms(AbsenceAlarms absenceAlarms)
		{
			UpdateAbsenceAlarms(absenceAlarms, null);
		}

		public void UpdateAbsenceAlarms(AbsenceAlarms absenceAlarms, SqlTransaction trans)
		{
			// With a transaction, all three change commands run on the transaction's own
			// connection instead of this instance's conn, so the writes join that transaction.
			SqlConnection theConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(theConn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(theConn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(theConn, trans);
			DataHelper.UpdateSafely(dataAdapter, absenceAlarms);
		}

		public void DeleteAbsenceAlarms(int id)
		{
			// Reuses the cached delete command with a null transaction, so this single delete
			// never joins a transaction passed to UpdateAbsenceAlarms.
			SqlCommand command = getDeleteCommand(conn, null);
			command.Parameters[ID_PARAM].Value = id; 

			try
			{
				// Opened here and closed in finally even when the procedure throws. If conn is
				// already open, Open throws instead.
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
