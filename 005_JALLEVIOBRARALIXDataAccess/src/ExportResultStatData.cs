/*
 * Runs four export-result statistics stored procedures and returns each result in a freshly
 * created data object. Each public getter asks a lazy builder for its SqlCommand, sets the same
 * three parameters (start date, end date and a department ID string), makes that command the
 * shared adapter's SelectCommand and fills a new result object. Each command is created once per
 * instance and reused on later calls. Every query runs on the one connection this instance creates
 * from Configuration.ConnectionString. Because the adapter and the commands are instance state,
 * calls on one instance must not overlap.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ExportResultStatData
	{
		public const String START_DATE_PARAM = "@START_DATE";
		public const String END_DATE_PARAM = "@END_DATE";
		public const String DEP_IDS_PARAM = "@DEP_IDS";
		/// <summary>
		/// Cached commands stay null until their builder first runs; after that the same SqlCommand
		/// and its parameter collection are reused on every call.
		/// </summary>
		private SqlCommand selectSumCommand = null;
		private SqlCommand selectSumByDateCommand = null;
		private SqlCommand selectDetailSumCommand = null;
		private SqlCommand selectDetailSumByDateCommand = null;
		/// <summary>
		/// One adapter serves all four queries, and each getter swaps in its own SelectCommand just
		/// before filling.
		/// </summary>
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Created here but never opened in this class, because SqlDataAdapter.Fill opens a closed
		/// connection itself and closes it again when the fill ends.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public ExportResultStatData()
		{
			dataAdapter = new SqlDataAdapter();

		}

		/// <summary>
		/// The first call creates the procedure command and its three typed parameters. Later calls
		/// pass the cached command to DataAccessHelper.CleanCommandParameters before the caller
		/// writes new values. Both paths rebind it to the given connection.
		/// </summary>
		private SqlCommand getSelectSumCommand(SqlConnection conn) 
		{
			if(selectSumCommand==null) 
			{
				selectSumCommand = new SqlCommand(@"[GetExportResultSumMultipleDep]");
				selectSumCommand.CommandType = CommandType.StoredProcedure;
				selectSumCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectSumCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				// Departments go in as one string of up to 4000 characters rather than as a list,
				// so the procedure has to take the IDs out of that text.
				selectSumCommand.Parameters.Add(DEP_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectSumCommand);
			}
			selectSumCommand.Connection = conn;

			return selectSumCommand;
			
		}

		/// <summary>
		/// Same build-once pattern as getSelectSumCommand, for the per-date sum procedure.
		/// </summary>
		private SqlCommand getSelectSumByDateCommand(SqlConnection conn) 
		{
			if(selectSumByDateCommand==null) 
			{
				selectSumByDateCommand = new SqlCommand(@"[GetExportResultSumDateMultipleDep]");
				selectSumByDateCommand.CommandType = CommandType.StoredProcedure;
				selectSumByDateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectSumByDateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectSumByDateCommand.Parameters.Add(DEP_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectSumByDateCommand);
			}
			selectSumByDateCommand.Connection = conn;

			return selectSumByDateCommand;
			
		}

		/// <summary>
		/// Same pattern again, for the detail-sum procedure.
		/// </summary>
		private SqlCommand getSelectDetailSumCommand(SqlConnection conn) 
		{
			if(selectDetailSumCommand==null) 
			{
				selectDetailSumCommand = new SqlCommand(@"[GetExportResultStatDetailSumMultipleDep]");
				selectDetailSumCommand.CommandType = CommandType.StoredProcedure;
				selectDetailSumCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectDetailSumCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectDetailSumCommand.Parameters.Add(DEP_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectDetailSumCommand);
			}
			selectDetailSumCommand.Connection = conn;

			return selectDetailSumCommand;
			
		}

		/// <summary>
		/// Same pattern, for the per-date detail-sum procedure.
		/// </summary>
		private SqlCommand getSelectDetailSumByDateCommand(SqlConnection conn) 
		{
			if(selectDetailSumByDateCommand==null) 
			{
				selectDetailSumByDateCommand = new SqlCommand(@"[GetExportResultStatDetailSumDateMultipleDep]");
				selectDetailSumByDateCommand.CommandType = CommandType.StoredProcedure;
				selectDetailSumByDateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectDetailSumByDateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectDetailSumByDateCommand.Parameters.Add(DEP_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectDetailSumByDateCommand);
			}
			selectDetailSumByDateCommand.Connection = conn;

			return selectDetailSumByDateCommand;
			
		}

		/// <summary>
		/// The dates and the ID string go to the procedure unchanged. The caller decides the range
		/// and the ID format; nothing is checked here.
		/// </summary>
		public ExportResultStatDetailSum GetExportResultStatDetailSum(DateTime startDate, DateTime endDate, string depIDs)
		{
			dataAdapter.SelectCommand = getSelectDetailSumCommand(conn);

			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[DEP_IDS_PARAM].Value = depIDs;
			
			ExportResultStatDetailSum daten = new ExportResultStatDetailSum();

			// Fill opens the connection, runs the procedure, loads its rows into the new object
			// and closes the connection again, so the caller gets a separate result object on
			// every call.
			dataAdapter.Fill(daten);

			return daten;
		}

		/// <summary>
		/// Differs from GetExportResultStatDetailSum only in the procedure it runs. The result
		/// still goes into an ExportResultStatDetailSum object.
		/// </summary>
		public ExportResultStatDetailSum GetExportResultStatDetailSumByDate(DateTime startDate, DateTime endDate, string depIDs)
		{
			dataAdapter.SelectCommand = getSelectDetailSumByDateCommand(conn);

			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[DEP_IDS_PARAM].Value = depIDs;
			
			ExportResultStatDetailSum daten = new ExportResultStatDetailSum();

			dataAdapter.Fill(daten);

			return daten;
		}

		/// <summary>
		/// Uses the sum procedure and returns its rows in a new ExportResultSum.
		/// </summary>
		public ExportResultSum GetExportResultSum(DateTime startDate, DateTime endDate, string depIDs)
		{
			dataAdapter.SelectCommand = getSelectSumCommand(conn);

			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[DEP_IDS_PARAM].Value = depIDs;

			ExportResultSum daten = new ExportResultSum();

			dataAdapter.Fill(daten);

			return daten;
		}

		/// <summary>
		/// Per-date version of GetExportResultSum. It fills the same ExportResultSum type, so both
		/// sum queries must return a shape that type accepts.
		/// </summary>
		public ExportResultSum GetExportResultSumByDate(DateTime startDate, DateTime endDate, string depIDs)
		{
			dataAdapter.SelectCommand = getSelectSumByDateCommand(conn);

			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[DEP_IDS_PARAM].Value = depIDs;

			ExportResultSum daten = new ExportResultSum();

			dataAdapter.Fill(daten);

			return daten;
		}
	}
}
