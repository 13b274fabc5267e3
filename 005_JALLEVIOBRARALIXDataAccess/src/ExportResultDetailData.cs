/*
 * Loads and saves export result detail rows through two parallel sets of stored procedures, the
 * plain set and the Stat set, which take the same parameters and differ only in procedure name.
 * All eight commands are built on first use, cached on the instance and given a connection and
 * transaction again on each use. One SqlDataAdapter serves both sets, so each Get or Update call
 * replaces the adapter's commands before it runs. Updates can be sent in batches, in which case
 * output values are not written back, or one row at a time so each inserted row gets its new
 * RESULT_DETAIL_ID. When the instance is built with notifyUpdates, every row the adapter sends is
 * passed on through the RowUpdated event.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ExportResultDetailData

	{
		/// <summary>
		/// These names are used by the insert, update and delete commands of both sets, which bind
		/// each one to the table column of the same name.
		/// </summary>
		public const string RESULT_DETAIL_ID_PARAM = "@RESULT_DETAIL_ID";
		public const string RESULT_ID_PARAM = "@RESULT_ID";
		public const string ACCOUNT_DESC_PARAM = "@ACCOUNT_DESC";
		public const string ACCOUNT_ID_PARAM = "@ACCOUNT_ID";
		public const string EXPORT_ACCOUNT_ID_PARAM = "@EXPORT_ACCOUNT_ID";
		public const string MINUTES_PARAM = "@MINUTES";
		public const string INTERVAL_PARAM = "@INTERVAL";
		public const string PAY_PER_HOUR_PARAM = "@PAY_PER_HOUR";
		public const string PAY_SUM_PARAM = "@PAY_SUM";
		/// <summary>
		/// These four names are used only by the two select commands, which take them as plain
		/// input values with no source column.
		/// </summary>
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string INCLUDE_CORRECTIONS_PARAM = "@INCLUDE_CORRECTIONS";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		/// <summary>
		/// The Stat versions of the four commands above, cached the same way but in separate
		/// fields, so switching sets never rebuilds a command.
		/// </summary>
		private SqlCommand selectStatCommand;
		private SqlCommand insertStatCommand;
		private SqlCommand updateStatCommand;
		private SqlCommand deleteStatCommand;
		/// <summary>
		/// The one adapter for both sets; its commands, their UpdatedRowSource and UpdateBatchSize
		/// stay as the last call left them until the next call replaces them.
		/// </summary>
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// Raised once for each row the adapter sends, and only when the constructor received
		/// notifyUpdates = true.
		/// </summary>
		public event RowUpdatedEvent RowUpdated;
		private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

		public ExportResultDetailData(bool notifyUpdates)
		{
			dataAdapter = new SqlDataAdapter();
			dataAdapter.TableMappings.Add("Table", "EXPORT_RESULT_DETAILS");

			// Without notifyUpdates no handler is attached, so dataAdapter_RowUpdated never runs
			// and RowUpdated is never raised.
			if (notifyUpdates)
			{
				dataAdapter.RowUpdated += new SqlRowUpdatedEventHandler(dataAdapter_RowUpdated);
			}
		}

		#region Private Command Builders
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetExportResultDetails]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The select takes an employee, a date range and a corrections flag; how they
				// filter rows is decided by the procedure.
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(INCLUDE_CORRECTIONS_PARAM, SqlDbType.Bit, 1);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			selectCommand.Connection = conn;
			return selectCommand;
		}

		/// <summary>
		/// Takes the same four parameters as getSelectCommand and calls only a different procedure,
		/// so the caller sets values the same way.
		/// </summary>
		private SqlCommand getSelectStatCommand(SqlConnection conn)
		{
			if (selectStatCommand == null)
			{
				selectStatCommand = new SqlCommand("[GetExportResultStatDetails]");
				selectStatCommand.CommandType = CommandType.StoredProcedure;
				selectStatCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectStatCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectStatCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectStatCommand.Parameters.Add(INCLUDE_CORRECTIONS_PARAM, SqlDbType.Bit, 1);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectStatCommand);
			}

			selectStatCommand.Connection = conn;
			return selectStatCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertExportResultDetails]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// The output key is bound to RESULT_DETAIL_ID, but it reaches the row only when
				// UpdatedRowSource allows it, that is, only in non-batched mode.
				insertCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(RESULT_ID_PARAM, SqlDbType.Int, 4, "RESULT_ID");
				insertCommand.Parameters.Add(ACCOUNT_DESC_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_DESC");
				insertCommand.Parameters.Add(ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "ACCOUNT_ID");
				insertCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
				insertCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
				insertCommand.Parameters.Add(INTERVAL_PARAM, SqlDbType.NVarChar, 150, "INTERVAL");
				insertCommand.Parameters.Add(PAY_PER_HOUR_PARAM, SqlDbType.Decimal, 9, "PAY_PER_HOUR");
				insertCommand.Parameters.Add(PAY_SUM_PARAM, SqlDbType.Decimal, 9, "PAY_SUM");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		/// <summary>
		/// Has the same parameter layout as getInsertCommand, so one ExportResultDetails table can
		/// be written by either set.
		/// </summary>
		private SqlCommand getInsertStatCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertStatCommand == null)
			{
				insertStatCommand = new SqlCommand("[InsertExportResultStatDetails]");
				insertStatCommand.CommandType = CommandType.StoredProcedure;
				insertStatCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID").Direction = ParameterDirection.Output;
				insertStatCommand.Parameters.Add(RESULT_ID_PARAM, SqlDbType.Int, 4, "RESULT_ID");
				insertStatCommand.Parameters.Add(ACCOUNT_DESC_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_DESC");
				insertStatCommand.Parameters.Add(ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "ACCOUNT_ID");
				insertStatCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
				insertStatCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
				insertStatCommand.Parameters.Add(INTERVAL_PARAM, SqlDbType.NVarChar, 150, "INTERVAL");
				insertStatCommand.Parameters.Add(PAY_PER_HOUR_PARAM, SqlDbType.Decimal, 9, "PAY_PER_HOUR");
				insertStatCommand.Parameters.Add(PAY_SUM_PARAM, SqlDbType.Decimal, 9, "PAY_SUM");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertStatCommand);
			}

			insertStatCommand.Connection = conn;
			insertStatCommand.Transaction = trans;
			return insertStatCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateExportResultDetails]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original row version finds the stored row by the key it had when loaded,
				// even if RESULT_DETAIL_ID was changed since.
				updateCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(RESULT_ID_PARAM, SqlDbType.Int, 4, "RESULT_ID");
				updateCommand.Parameters.Add(ACCOUNT_DESC_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_DESC");
				updateCommand.Parameters.Add(ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "ACCOUNT_ID");
				updateCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
				updateCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
				updateCommand.Parameters.Add(INTERVAL_PARAM, SqlDbType.NVarChar, 150, "INTERVAL");
				updateCommand.Parameters.Add(PAY_PER_HOUR_PARAM, SqlDbType.Decimal, 9, "PAY_PER_HOUR");
				updateCommand.Parameters.Add(PAY_SUM_PARAM, SqlDbType.Decimal, 9, "PAY_SUM");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		private SqlCommand getUpdateStatCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateStatCommand == null)
			{
				updateStatCommand = new SqlCommand("[UpdateExportResultStatDetails]");
				updateStatCommand.CommandType = CommandType.StoredProcedure;
				updateStatCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID").SourceVersion = DataRowVersion.Original;
				updateStatCommand.Parameters.Add(RESULT_ID_PARAM, SqlDbType.Int, 4, "RESULT_ID");
				updateStatCommand.Parameters.Add(ACCOUNT_DESC_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_DESC");
				updateStatCommand.Parameters.Add(ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "ACCOUNT_ID");
				updateStatCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
				updateStatCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
				updateStatCommand.Parameters.Add(INTERVAL_PARAM, SqlDbType.NVarChar, 150, "INTERVAL");
				updateStatCommand.Parameters.Add(PAY_PER_HOUR_PARAM, SqlDbType.Decimal, 9, "PAY_PER_HOUR");
				updateStatCommand.Parameters.Add(PAY_SUM_PARAM, SqlDbType.Decimal, 9, "PAY_SUM");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateStatCommand);
			}

			updateStatCommand.Connection = conn;
			updateStatCommand.Transaction = trans;
			return updateStatCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteExportResultDetails]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Sends only the key; this same cached command also serves
				// DeleteExportResultDetails directly.
				deleteCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		private SqlCommand getDeleteStatCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteStatCommand == null)
			{
				deleteStatCommand = new SqlCommand("[DeleteExportResultStatDetails]");
				deleteStatCommand.CommandType = CommandType.StoredProcedure;
				deleteStatCommand.Parameters.Add(RESULT_DETAIL_ID_PARAM, SqlDbType.Int, 4, "RESULT_DETAIL_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteStatCommand);
			}

			deleteStatCommand.Connection = conn;
			deleteStatCommand.Transaction = trans;
			return deleteStatCommand;
		}
		#endregion

		#region public
		public ExportResultDetails GetExportResultDetails(int employeeID, DateTime startDate, DateTime endDate, 
			bool includeCorrections)
		{
			// Fill opens the instance connection itself when it is closed and closes it
			// afterwards, so no Open or Close is needed here.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[INCLUDE_CORRECTIONS_PARAM].Value = includeCorrections;

			ExportResultDetails table = new ExportResultDetails();
			dataAdapter.Fill(table);
			return table;
		}

		/// <summary>
		/// Matches GetExportResultDetails except that it calls the Stat select procedure; both
		/// return the same table type.
		/// </summary>
		public ExportResultDetails GetExportResultStatDetails(int employeeID, DateTime startDate, DateTime endDate, 
			bool includeCorrections)
		{
			dataAdapter.SelectCommand = getSelectStatCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[INCLUDE_CORRECTIONS_PARAM].Value = includeCorrections;

			ExportResultDetails table = new ExportResultDetails();
			dataAdapter.Fill(table);
			return table;
		}

		/// <summary>
		/// Defaults to no transaction and batch mode, so rows inserted through this overload do not
		/// get their generated RESULT_DETAIL_ID back.
		/// </summary>
		public void UpdateExportResultDetails(ExportResultDetails exportResultDetails)
		{
			this.UpdateExportResultDetails(exportResultDetails, null, true);
		}

		public void UpdateExportResultDetails(ExportResultDetails exportResultDetails, SqlTransaction trans, bool useBatchUpdating)
		{
			// A given transaction brings its own connection, so all three commands join it; with
			// null, the instance connection is used and no transaction is set.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// UpdateBatchSize 0 lets the adapter put as many rows in one batch as the server
			// allows. ADO.NET requires UpdatedRowSource to be None or OutputParameters when
			// batching, and None means no output values are copied back into the rows.
			if (useBatchUpdating)
			{
				dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.UpdateBatchSize = 0;
			}
			else
			{
				// Batch size 1 sends one row per round trip, and Both copies output parameters and
				// the first returned record into that row, so a new row gets its generated
				// RESULT_DETAIL_ID.
				dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.UpdateBatchSize = 1;
			}

			DataHelper.UpdateSafely(dataAdapter, exportResultDetails);
		}

		/// <summary>
		/// Passing null for trans uses the instance connection. Otherwise it follows the same
		/// batching rules as UpdateExportResultDetails, applied to the Stat commands.
		/// </summary>
		public void UpdateExportResultStatDetails(ExportResultDetails exportResultStatDetails, SqlTransaction trans, bool useBatchUpdating)
		{
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			// After this call the shared adapter holds the Stat commands and this batching choice
			// until another Get or Update replaces them.
			dataAdapter.InsertCommand = getInsertStatCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateStatCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteStatCommand(conn, trans);

			if (useBatchUpdating)
			{
				dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.None;
				dataAdapter.UpdateBatchSize = 0;
			}
			else
			{
				dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.Both;
				dataAdapter.UpdateBatchSize = 1;
			}

			DataHelper.UpdateSafely(dataAdapter, exportResultStatDetails);
		}
		#endregion
		#region adapter event handlers
		/// <summary>
		/// Runs once per batch, or once per row when the batch size is 1, and only when
		/// notifyUpdates was set.
		/// </summary>
		private void dataAdapter_RowUpdated(object sender, SqlRowUpdatedEventArgs e)
		{
			if (RowUpdated != null)
			{
				// A batched update reports all of its rows in one event, so each row is passed on.
				DataRow[] rows = new DataRow[e.RowCount];
				// In non-batched mode RowCount is 1, so each row still gets exactly one RowUpdated
				// call.
				e.CopyToRows(rows);
				foreach (DataRow row in rows)
					RowUpdated(this, row);
			}
			else
			{
				// If notifyUpdates was set but nothing is subscribed, this exception is thrown
				// from inside the adapter's update and stops it at the first row sent.
				throw new ApplicationException("Event RowUpdated must be handled when notifyUpdates is true");
			}
		}

		public void DeleteExportResultDetails(int resultDetailID)
		{
			// Uses the instance connection with no transaction, which clears any transaction an
			// earlier update left on the cached command.
			SqlCommand deleteCmd = getDeleteCommand(conn, null);
			deleteCmd.Parameters[RESULT_DETAIL_ID_PARAM].Value = resultDetailID;

			try
			{
				conn.Open();
				deleteCmd.ExecuteNonQuery();
			}
			finally
			{
				// Closed in finally, so a failed delete still leaves the connection closed for the
				// next call.
				conn.Close();
			}
		}

		#endregion

	}
}
