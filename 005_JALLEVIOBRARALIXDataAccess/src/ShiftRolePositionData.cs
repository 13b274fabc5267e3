/*
 * Reads and saves rows that link a role to a position, keyed by the pair ROLE_ID and POSITION_ID,
 * through stored procedures on one SqlDataAdapter and SqlConnection per instance. Each command is
 * built on first request, cached in a field, passed through
 * DataAccessHelper.CleanCommandParameters when reused, and given the current connection and
 * transaction. Reads fill a new ShiftRolePositions. Saves load the insert, update and delete
 * commands into the adapter and pass it to DataHelper.UpdateSafely. The update command sends both
 * the original and the current POSITION_ID, so a link can be moved to another position within the
 * same role.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
    /// <summary>
    /// The adapter and the cached commands are per-instance state, and each public method assigns
    /// the commands it needs before running.
    /// </summary>
    public class ShiftRolePositionData {

        //DBParameter
        public const string ROLE_ID_PARAM = "@ROLE_ID";
        /// <summary>
        /// Carries the POSITION_ID a row had when it was loaded, so the update procedure can find
        /// the stored link after the position was changed in memory.
        /// </summary>
        public const string POSITION_ID_ORIGINAL_PARAM = "@POSITION_ID_ORIGINAL";
        public const string POSITION_ID_PARAM = "@POSITION_ID";

        //SQL Command
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;
        //DataAdapter
        private SqlDataAdapter dataAdapter;
        //SqlConnection
        private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
        public ShiftRolePositionData()
        {
            this.dataAdapter = new SqlDataAdapter();
            // Fill loads the default "Table" result set into SHIFT_ROLE_POSITIONS through this
            // mapping.
            this.dataAdapter.TableMappings.Add("Table", "SHIFT_ROLE_POSITIONS");
        }
        #region Command

        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            // Built once per instance; callers set parameter values after getting the reused
            // command back.
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetShiftRolePositions]");
                selectCommand.CommandType = CommandType.StoredProcedure;
                selectCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4);
                // Both key parts are filters with no source column; they are set only in
                // GetShiftRolePositions(int, int).
                selectCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4);
            } else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }
            // The connection is rebound on every request because the same cached command serves
            // all callers.
            selectCommand.Connection = conn;
            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertShiftRolePositions]");
                insertCommand.CommandType = CommandType.StoredProcedure;

                // Insert has no output parameter: both key values come from the row itself, so
                // nothing is written back after the insert.
                insertCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
                insertCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4, "POSITION_ID");
            } else {
                DataAccessHelper.CleanCommandParameters(insertCommand);
            }
            insertCommand.Connection = conn;
            insertCommand.Transaction = trans;
            return insertCommand;
        }

        private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (updateCommand == null) {
                updateCommand = new SqlCommand("[UpdateShiftRolePositions]");
                updateCommand.CommandType = CommandType.StoredProcedure;

                // ROLE_ID is taken from the current value only, so the procedure receives whatever
                // role the row now holds.
                updateCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
                // With a POSITION_ID edited from 5 to 7, this sends @POSITION_ID_ORIGINAL = 5 and
                // @POSITION_ID = 7.
                updateCommand.Parameters.Add(POSITION_ID_ORIGINAL_PARAM, SqlDbType.Int, 4, "POSITION_ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4, "POSITION_ID");
            } else {
                DataAccessHelper.CleanCommandParameters(updateCommand);
            }
            updateCommand.Connection = conn;
            updateCommand.Transaction = trans;
            return updateCommand;
        }

        private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (deleteCommand == null) {
                deleteCommand = new SqlCommand("[DeleteShiftRolePositions]");
                deleteCommand.CommandType = CommandType.StoredProcedure;
                // Both key columns are bound so the adapter can drive deletes from rows, and
                // DeleteShiftRolePositions sets them directly.
                deleteCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
                deleteCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4, "POSITION_ID");
            } else {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }
            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;
            return deleteCommand;
        }
        #endregion

        #region public method

        public ShiftRolePositions GetShiftRolePositions()
        {
            // This overload gives neither key filter a value.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            ShiftRolePositions aabs = new ShiftRolePositions();
            // Fill opens a closed connection and closes it again when done.
            dataAdapter.Fill(aabs);
            return aabs;
        }

        /// <summary>
        /// Return ShiftRolePositions according the parameter.
        /// </summary>
        /// <param name="role_id">shiftrolepositionID's role_id. The PK.</param>
        /// <param name="position_id">shiftrolepositionID's position_id. The PK.</param>
        /// <returns>ShiftRolePositions</returns>
        public ShiftRolePositions GetShiftRolePositions(int role_id, int position_id)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            // Both filter values stay on the cached parameters until the next getSelectCommand
            // passes them through CleanCommandParameters.
            dataAdapter.SelectCommand.Parameters[ROLE_ID_PARAM].Value = role_id;
            dataAdapter.SelectCommand.Parameters[POSITION_ID_PARAM].Value = position_id;

            ShiftRolePositions shiftrolepositions = new ShiftRolePositions();
            dataAdapter.Fill(shiftrolepositions);
            return shiftrolepositions;
        }

        /// <summary>
        /// Update ShiftRolePositions by shiftrolepositionID's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="shiftrolepositions">shiftrolepositionsFrom the information.</param>
        public void UpdateShiftRolePositions(ShiftRolePositions shiftrolepositions)
        {
            UpdateShiftRolePositions(shiftrolepositions, null);
        }

        /// <summary>
        /// Update ShiftRolePositions by shiftrolepositionID's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="shiftrolepositions">shiftrolepositionsFrom the information.</param>
        /// <param name="trans">SqlTransaction.</param>
        public void UpdateShiftRolePositions(ShiftRolePositions shiftrolepositions, SqlTransaction trans)
        {
            // A transaction brings the connection it belongs to, and all three commands must use
            // it; without one, this instance's connection is used.
            SqlConnection conn = (trans == null ? this.conn : trans.Connection);
            dataAdapter.InsertCommand = getInsertCommand(conn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
            // One call sends all changed rows, each through the command that matches its row
            // state.
            DataHelper.UpdateSafely(dataAdapter, shiftrolepositions);
        }

        /// <summary>
        /// Delete one record in ShiftRolePositions.
        /// </summary>
        /// <param name="role_id">shiftrolepositionID's role_id. The PK.</param>
        /// <param name="position_id">shiftrolepositionID's position_id. The PK.</param>
        public void DeleteShiftRolePositions(int role_id, int position_id)
        {
            // A null transaction runs the delete on its own.
            SqlCommand deleteCommand = getDeleteCommand(conn, null);
            deleteCommand.Parameters[ROLE_ID_PARAM].Value = role_id;
            deleteCommand.Parameters[POSITION_ID_PARAM].Value = position_id;
            // The connection is closed in finally even if the procedure fails.
            try {
                conn.Open();
                // The affected-row count is discarded, so a key pair with no row finishes without
                // an error from this method.
                deleteCommand.ExecuteNonQuery();
            } finally {
                conn.Close();
            }
        }
        #endregion
    }
}
