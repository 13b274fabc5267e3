/*
 * Reads and saves export file definitions through four stored procedures, sharing one
 * SqlDataAdapter and four commands cached per instance. A definition holds a name, a description,
 * record and line separators, two bit flags and six XML tag names; the insert and update commands
 * map each of these to a same-named column of the row. Reads may filter by file id and fill a new
 * ExportFiles. Saves bind the commands to the instance's connection or to a caller's transaction
 * and pass the rows to DataHelper.UpdateSafely. The single-row delete reuses the cached delete
 * command and opens and closes the connection itself.
 */
using System;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess {
    public class ExportFileData {
        public const string FILE_ID_PARAM = "@FILE_ID";
        public const string NAME_PARAM = "@NAME";
        public const string DESCRIPTION_PARAM = "@DESCRIPTION";
        public const string RECORD_SEPARATOR_PARAM = "@RECORD_SEPARATOR";
        public const string RECORD_LINE_SEPARATOR_PARAM = "@RECORD_LINE_SEPARATOR";
        public const string ADD_EMPTY_EXPORT_ID_PARAM = "@ADD_EMPTY_EXPORT_ID";
        public const string ADD_COL_NAMES_PARAM = "@ADD_COL_NAMES";
        public const string XML_ROOT_TAG_PARAM = "@XML_ROOT_TAG";
        public const string XML_RECORDS_TAG_PARAM = "@XML_RECORDS_TAG";
        public const string XML_RECORD_TAG_PARAM = "@XML_RECORD_TAG";
        public const string XML_HEADER_TAG_PARAM = "@XML_HEADER_TAG";
        public const string XML_DETAILS_TAG_PARAM = "@XML_DETAILS_TAG";
        public const string XML_DETAIL_TAG_PARAM = "@XML_DETAIL_TAG";

        /// <summary>
        /// Each command is built once, on first request; later requests reuse the same object after
        /// DataAccessHelper.CleanCommandParameters runs on it.
        /// </summary>
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;

        /// <summary>
        /// Owned by this instance; Fill opens and closes it, and the single-row delete does the
        /// same explicitly.
        /// </summary>
        private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

        private SqlDataAdapter dataAdapter;

        public ExportFileData() {
            dataAdapter = new SqlDataAdapter();

            // Rows from the first result set, which Fill names "Table", go into the EXPORT_FILES
            // table of the target.
            dataAdapter.TableMappings.Add("Table", "EXPORT_FILES");

        }

        private SqlCommand getSelectCommand(SqlConnection conn) {
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetExportFiles]");
                selectCommand.CommandType = System.Data.CommandType.StoredProcedure;

                // FILE_ID is the only select parameter; the no-argument read leaves it without a
                // value.
                selectCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int,4);                }
            else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            selectCommand.Connection = conn;

            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertExportFiles]");
                insertCommand.CommandType = System.Data.CommandType.StoredProcedure;

               // Output direction with source column FILE_ID: the key produced by the insert
               // procedure is copied back into the new row.
               insertCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int, 4, "FILE_ID").Direction = ParameterDirection.Output;
                // SqlParameter Size limits how much of a variable-length value is sent, so NAME
                // and DESCRIPTION carry at most 100 characters each.
                insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
                insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
                // Size 1 sends a single character, for example a tab or a semicolon.
                insertCommand.Parameters.Add(RECORD_SEPARATOR_PARAM, SqlDbType.NVarChar, 1, "RECORD_SEPARATOR");
                // Size 2 fits a two-character line break such as carriage return plus line feed; a
                // longer value is cut to its first two characters.
                insertCommand.Parameters.Add(RECORD_LINE_SEPARATOR_PARAM, SqlDbType.NVarChar, 2, "RECORD_LINE_SEPARATOR");
                // Both flags are sent as SQL bit values taken from their same-named columns.
                insertCommand.Parameters.Add(ADD_EMPTY_EXPORT_ID_PARAM, SqlDbType.Bit, 1, "ADD_EMPTY_EXPORT_ID");
                insertCommand.Parameters.Add(ADD_COL_NAMES_PARAM, SqlDbType.Bit, 1, "ADD_COL_NAMES");
                // Each of the six XML tag names is sent with at most 50 characters.
                insertCommand.Parameters.Add(XML_ROOT_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_ROOT_TAG");
                insertCommand.Parameters.Add(XML_RECORDS_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_RECORDS_TAG");
                insertCommand.Parameters.Add(XML_RECORD_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_RECORD_TAG");
                insertCommand.Parameters.Add(XML_HEADER_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_HEADER_TAG");
                insertCommand.Parameters.Add(XML_DETAILS_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_DETAILS_TAG");
                insertCommand.Parameters.Add(XML_DETAIL_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_DETAIL_TAG");

            }
            else {
                DataAccessHelper.CleanCommandParameters(insertCommand);
            }

            insertCommand.Connection = conn;
            insertCommand.Transaction = trans;

            return insertCommand;
        }

        private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
            if (updateCommand == null) {
                updateCommand = new SqlCommand("[UpdateExportFiles]");
                updateCommand.CommandType = System.Data.CommandType.StoredProcedure;

// The key is taken from the Original row version, so an edited FILE_ID still identifies the stored
// record being updated.
updateCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int, 4, "FILE_ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
                updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
                updateCommand.Parameters.Add(RECORD_SEPARATOR_PARAM, SqlDbType.NVarChar, 1, "RECORD_SEPARATOR");
                updateCommand.Parameters.Add(RECORD_LINE_SEPARATOR_PARAM, SqlDbType.NVarChar, 2, "RECORD_LINE_SEPARATOR");
                updateCommand.Parameters.Add(ADD_EMPTY_EXPORT_ID_PARAM, SqlDbType.Bit, 1, "ADD_EMPTY_EXPORT_ID");
                updateCommand.Parameters.Add(ADD_COL_NAMES_PARAM, SqlDbType.Bit, 1, "ADD_COL_NAMES");
                updateCommand.Parameters.Add(XML_ROOT_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_ROOT_TAG");
                updateCommand.Parameters.Add(XML_RECORDS_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_RECORDS_TAG");
                updateCommand.Parameters.Add(XML_RECORD_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_RECORD_TAG");
                updateCommand.Parameters.Add(XML_HEADER_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_HEADER_TAG");
                updateCommand.Parameters.Add(XML_DETAILS_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_DETAILS_TAG");
                updateCommand.Parameters.Add(XML_DETAIL_TAG_PARAM, SqlDbType.NVarChar, 50, "XML_DETAIL_TAG");

            }
            else {
                DataAccessHelper.CleanCommandParameters(updateCommand);
            }

            updateCommand.Connection = conn;
            updateCommand.Transaction = trans;

            return updateCommand;
        }

        private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
            if (deleteCommand == null) {
                deleteCommand = new SqlCommand("[DeleteExportFiles]");
                deleteCommand.CommandType = System.Data.CommandType.StoredProcedure;
                // Deletion needs only the key; the adapter reads FILE_ID from the deleted row, and
                // the single-row method sets it by hand.
                deleteCommand.Parameters.Add(FILE_ID_PARAM, SqlDbType.Int, 4, "FILE_ID");
            }
            else {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }

            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;

            return deleteCommand;
        }



        public ExportFiles GetExportFiles() {
            dataAdapter.SelectCommand = getSelectCommand(conn);

            ExportFiles result = new ExportFiles();
            dataAdapter.Fill(result);
            return result;
        }

        public ExportFiles GetExportFiles(int file_id) {
		dataAdapter.SelectCommand = getSelectCommand(conn);


            // For example, file_id 7 runs GetExportFiles with @FILE_ID = 7.
            dataAdapter.SelectCommand.Parameters[FILE_ID_PARAM].Value = file_id;            
            
            ExportFiles result = new ExportFiles();
            dataAdapter.Fill(result);
            return result;
        }


        public void UpdateExportFiles(ExportFiles exportfiles) {
            UpdateExportFiles(exportfiles, null);
        }

        public void UpdateExportFiles(ExportFiles exportfiles, SqlTransaction trans) {
            // The transaction's own connection is required when a transaction is given; otherwise
            // the instance connection is used.
            SqlConnection readyConn = trans == null ? conn : trans.Connection;

            dataAdapter.InsertCommand = getInsertCommand(readyConn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(readyConn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(readyConn, trans);

            DataHelper.UpdateSafely(dataAdapter, exportfiles);
        }

        public void DeleteExportFiles(Int32 file_id) {
            // Null here removes any transaction left on the shared command by a previous
            // UpdateExportFiles call.
            SqlCommand cmd = getDeleteCommand(conn, null);

            cmd.Parameters[FILE_ID_PARAM].Value = file_id;

            try {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            finally {
                // Runs whether or not ExecuteNonQuery throws, so the connection never stays open
                // after this method.
                conn.Close();
            }
        }

    }
}
