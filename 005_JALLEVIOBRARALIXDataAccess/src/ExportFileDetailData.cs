/*
 * Reads and saves rows of EXPORT_FILE_DETAILS through four stored procedures, one each for select,
 * insert, update and delete. An instance owns one connection and one data adapter and builds each
 * command on first use, then reuses it. On reuse a getter clears the command's parameter values;
 * every getter binds the command to the connection it is given. Reads fill a new
 * ExportFileDetails, optionally filtered by ID. Saves pick the transaction's connection when a
 * transaction is given and the instance's own connection otherwise, set the adapter's three write
 * commands, and then pass the adapter to DataHelper.UpdateSafely.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess 
{
	public class ExportFileDetailData 
	{
		//Parameters
		public const string ID_PARAM = "@ID";
		/// <summary>
		/// These names are bound to the stored procedures' parameters by name, so each must match
		/// the procedure exactly.
		/// </summary>
		public const string FILE_ID_PARAM = "@FILE_ID";
		public const string ORDER_INDEX_PARAM = "@ORDER_INDEX";
		public const string IS_HEADER_PARAM = "@IS_HEADER";
		public const string NOTE_PARAM = "@NOTE";
		public const string DATA_TYPE_PARAM = "@DATA_TYPE";
		public const string FIELD_NAME_PARAM = "@FIELD_NAME";
		public const string PARAMETER_PARAM = "@PARAMETER";
		public const string LENGTH_PARAM = "@LENGTH";
		public const string ALIGNMENT_PARAM = "@ALIGNMENT";
		public const string FORMAT_PARAM = "@FORMAT";
		public const string FILL_WITH_CHAR_PARAM = "@FILL_WITH_CHAR";
		public const string PLUS_SIGN_CHAR_PARAM = "@PLUS_SIGN_CHAR";
		public const string XML_TAG_PARAM = "@XML_TAG";

		/// <summary>
		/// Shared by every call on this instance; the direct delete opens and closes it itself, and
		/// an adapter fill opens and closes it when it is closed.
		/// </summary>
		private SqlConnection conn = new SqlConnection (Configuration.ConnectionString);

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;

		public ExportFileDetailData() 
		{
			dataAdapter = new SqlDataAdapter();
			// When a DataSet is filled, the adapter's default result name "Table" is mapped to
			// EXPORT_FILE_DETAILS.
			dataAdapter.TableMappings.Add("Table", "EXPORT_FILE_DETAILS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetExportFileDetails]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
			} 
			else 
			{
				// Clearing the values keeps an ID set by an earlier filtered read from applying to
				// a later unfiltered one.
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertExportFileDetails]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// ID is an output mapped to the ID column, so the key the procedure returns is
				// written back into each inserted row.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int, 4, "FILE_ID");
				insertCommand.Parameters.Add(ORDER_INDEX_PARAM, SqlDbType.Int, 4, "ORDER_INDEX");
				// A Bit parameter sends IS_HEADER as true or false.
				insertCommand.Parameters.Add(IS_HEADER_PARAM, SqlDbType.Bit, 1, "IS_HEADER");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 50, "NOTE");
				insertCommand.Parameters.Add(DATA_TYPE_PARAM, SqlDbType.NVarChar, 20, "DATA_TYPE");
				insertCommand.Parameters.Add(FIELD_NAME_PARAM, SqlDbType.NVarChar, 25, "FIELD_NAME");
				insertCommand.Parameters.Add(PARAMETER_PARAM, SqlDbType.NVarChar, 50, "PARAMETER");
				insertCommand.Parameters.Add(LENGTH_PARAM, SqlDbType.Int, 4, "LENGTH");
				insertCommand.Parameters.Add(ALIGNMENT_PARAM, SqlDbType.NVarChar, 10, "ALIGNMENT");
				insertCommand.Parameters.Add(FORMAT_PARAM, SqlDbType.NVarChar, 20, "FORMAT");
				// With size 1 only the first character is sent; a value of "0 " would arrive as
				// "0".
				insertCommand.Parameters.Add(FILL_WITH_CHAR_PARAM, SqlDbType.NVarChar, 1, "FILL_WITH_CHAR");
				insertCommand.Parameters.Add(PLUS_SIGN_CHAR_PARAM, SqlDbType.NVarChar, 1, "PLUS_SIGN_CHAR");
				// Apart from ID's direction, the insert list matches the update list column for
				// column; a new column needs a parameter in both for either write to save it.
				insertCommand.Parameters.Add(XML_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_TAG");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
				updateCommand = new SqlCommand("[UpdateExportFileDetails]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original version makes the update find the row by the ID it had when loaded,
				// even if ID was changed in memory.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int, 4, "FILE_ID");
				updateCommand.Parameters.Add(ORDER_INDEX_PARAM, SqlDbType.Int, 4, "ORDER_INDEX");
				updateCommand.Parameters.Add(IS_HEADER_PARAM, SqlDbType.Bit, 1, "IS_HEADER");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 50, "NOTE");
				updateCommand.Parameters.Add(DATA_TYPE_PARAM, SqlDbType.NVarChar, 20, "DATA_TYPE");
				updateCommand.Parameters.Add(FIELD_NAME_PARAM, SqlDbType.NVarChar, 25, "FIELD_NAME");
				updateCommand.Parameters.Add(PARAMETER_PARAM, SqlDbType.NVarChar, 50, "PARAMETER");
				updateCommand.Parameters.Add(LENGTH_PARAM, SqlDbType.Int, 4, "LENGTH");
				updateCommand.Parameters.Add(ALIGNMENT_PARAM, SqlDbType.NVarChar, 10, "ALIGNMENT");
				updateCommand.Parameters.Add(FORMAT_PARAM, SqlDbType.NVarChar, 20, "FORMAT");
				updateCommand.Parameters.Add(FILL_WITH_CHAR_PARAM, SqlDbType.NVarChar, 1, "FILL_WITH_CHAR");
				updateCommand.Parameters.Add(PLUS_SIGN_CHAR_PARAM, SqlDbType.NVarChar, 1, "PLUS_SIGN_CHAR");
				updateCommand.Parameters.Add(XML_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_TAG");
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
				deleteCommand = new SqlCommand("[DeleteExportFileDetails]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Only ID is needed to delete, so no other column is bound.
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

		public ExportFileDetails GetExportFileDetails() 
		{
			// ID is left without a value here, so which rows return depends on how
			// GetExportFileDetails treats a missing ID.
			dataAdapter.SelectCommand = this.getSelectCommand(conn);

			ExportFileDetails exportfiledetails = new ExportFileDetails();

			dataAdapter.Fill(exportfiledetails);
			return exportfiledetails;
		}

		public ExportFileDetails GetExportFileDetails(int id) 
		{
			dataAdapter.SelectCommand = this.getSelectCommand(conn);
			// Set after the getter runs, because the getter clears all values on reuse.
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

			ExportFileDetails exportfiledetails = new ExportFileDetails();

			dataAdapter.Fill(exportfiledetails);
			return exportfiledetails;
		}

		public void UpdateExportFileDetails(ExportFileDetails exportfiledetails) 
		{
			this.UpdateExportFileDetails(exportfiledetails, null);
		}

		public void UpdateExportFileDetails(ExportFileDetails exportfiledetails, SqlTransaction trans) 
		{
			// Commands run on the transaction's connection so their writes belong to it; with no
			// transaction the instance's connection is used.
			SqlConnection tmpconn = trans == null ? conn : trans.Connection;

			dataAdapter.InsertCommand = this.getInsertCommand(tmpconn, trans);
			dataAdapter.UpdateCommand = this.getUpdateCommand(tmpconn, trans);
			dataAdapter.DeleteCommand = this.getDeleteCommand(tmpconn, trans);

			DataHelper.UpdateSafely(dataAdapter, exportfiledetails);
		}

		public void DeleteExportFileDetails(int id) 
		{
			SqlCommand cmd = this.getDeleteCommand(conn, null);

			cmd.Parameters[ID_PARAM].Value = id;

			try 
			{
				// There is no catch, so any exception reaches the caller, but finally still closes
				// the shared connection first.
				conn.Open();
				cmd.ExecuteNonQuery();
			} 
			finally 
			{
				conn.Close();
			}
		}
	}
}
