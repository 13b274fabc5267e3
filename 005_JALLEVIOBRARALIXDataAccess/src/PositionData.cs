/*
 * Reads and saves positions through four stored procedures, with one SqlDataAdapter and four
 * commands cached per instance. Reads can filter by a two-character country code and fill a new
 * Positions. Saves bind the insert, update and delete commands to the instance's connection or to
 * a caller's transaction and pass them to DataHelper.UpdateSafely. The insert and update commands
 * send only the ID and NAME columns, and the single-row delete reuses the adapter's cached delete
 * command.
 */
using System;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess {
    public class PositionData {
        public const string ID_PARAM = "@ID";
        public const string NAME_PARAM = "@NAME";
        public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";

        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;

        /// <summary>
        /// The instance's own connection, used by reads, by the single-row delete, and by saves
        /// made without a transaction.
        /// </summary>
        private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

        private SqlDataAdapter dataAdapter;

        public PositionData() {
            dataAdapter = new SqlDataAdapter();

            // Maps Fill's default result-set name "Table" to the POSITIONS table of the target.
            dataAdapter.TableMappings.Add("Table", "POSITIONS");

        }

        private SqlCommand getSelectCommand(SqlConnection conn) {
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetPositions]");
                selectCommand.CommandType = System.Data.CommandType.StoredProcedure;

                // NChar with size 2 holds a fixed two-character code, for example "SE".
                selectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NChar,2);
            }
            else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            selectCommand.Connection = conn;

            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertPositions]");
                insertCommand.CommandType = System.Data.CommandType.StoredProcedure;

               // The ID produced by the insert procedure comes back through this output parameter
               // into the row's ID column.
               insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
                // NAME is sent with at most 50 characters.
                insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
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
                updateCommand = new SqlCommand("[UpdatePositions]");
                updateCommand.CommandType = System.Data.CommandType.StoredProcedure;
                // The ID is read from the Original row version, so the update targets the record
                // as it was loaded.
                updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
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
                deleteCommand = new SqlCommand("[DeletePositions]");
                deleteCommand.CommandType = System.Data.CommandType.StoredProcedure;
                deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
            }
            else {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }

            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;

            return deleteCommand;
        }



        public Positions GetPositions() {
            dataAdapter.SelectCommand = getSelectCommand(conn);

            Positions result = new Positions();
            dataAdapter.Fill(result);
            return result;
        }

        public Positions GetPositions(String countryCode) {
            dataAdapter.SelectCommand = getSelectCommand(conn);

            // The value is assigned after getSelectCommand returns the cached or newly built
            // command.
            dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;

            Positions result = new Positions();
            dataAdapter.Fill(result);
            return result;
        }


        public void UpdatePositions(Positions positions) {
            UpdatePositions(positions, null);
        }

        public void UpdatePositions(Positions positions, SqlTransaction trans) {
            // Commands in a transaction must share its connection, so trans.Connection is taken
            // when trans is given.
            SqlConnection readyConn = trans == null ? conn : trans.Connection;

            dataAdapter.InsertCommand = getInsertCommand(readyConn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(readyConn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(readyConn, trans);

            DataHelper.UpdateSafely(dataAdapter, positions);
        }



        public void DeletePositions(Int32 id) {
            // A null transaction resets whatever an earlier UpdatePositions call left on this
            // shared command.
            SqlCommand cmd = getDeleteCommand(conn, null);

            cmd.Parameters[ID_PARAM].Value = id;

            try {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            finally {
                // Closing in finally releases the connection even when the delete procedure fails.
                conn.Close();
            }
        }

    }
}
