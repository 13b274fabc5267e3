/*
 * Reads and writes absence alarm definitions through four stored procedures, using one
 * SqlDataAdapter and one SqlConnection per instance, built from Configuration.ConnectionString.
 * Each private get...Command method builds its command and parameter list on first use and keeps
 * it in a field. On later calls it passes the cached command to
 * DataAccessHelper.CleanCommandParameters, then attaches the connection and transaction again.
 * Reads point the adapter's SelectCommand at the cached select and fill a new AbsenceAlarmDefs.
 * Saves put the insert, update and delete commands on the adapter and hand it, with the data, to
 * DataHelper.UpdateSafely, while DeleteAbsenceAlarmDefs runs the delete procedure directly for one
 * key.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
    /// <summary>
    /// The adapter, the connection and the four cached commands are shared instance state, so every
    /// public method reassigns the adapter's commands before using them rather than relying on what
    /// an earlier call left behind.
    /// </summary>
    public class AbsenceAlarmDefData {

        //DBParameter
        public const string ID_PARAM = "@ID";
        public const string REASON_ID_PARAM = "@REASON_ID";
        public const string MESSAGE_PARAM = "@MESSAGE";
        public const string PERIODS_PARAM = "@PERIODS";
        public const string PERIOD_TYPE_PARAM = "@PERIOD_TYPE";
        public const string DIRECTION_PARAM = "@DIRECTION";
        public const string FROM_POINT_PARAM = "@FROM_POINT";

        //SQL Command
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;
        //DataAdapter
        private SqlDataAdapter dataAdapter;
        //SqlConnection
        private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
        public AbsenceAlarmDefData()
        {
            this.dataAdapter = new SqlDataAdapter();
            // ADO.NET names the first result set "Table", so this mapping makes Fill load the
            // procedure's rows into the ABSENCE_ALARM_DEFS table of the target.
            this.dataAdapter.TableMappings.Add("Table", "ABSENCE_ALARM_DEFS");
        }
        #region Command

        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            // The command is built only once per instance; after that, the same parameter objects
            // are reused, which is why each caller sets values after this returns.
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetAbsenceAlarmDefs]");
                selectCommand.CommandType = CommandType.StoredProcedure;
                // No source column is given because this parameter is only a filter set by hand in
                // GetAbsenceAlarmDefs(int), never read from a row.
                selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
            } else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }
            // The connection is set on every call because the same cached command may serve
            // different callers.
            selectCommand.Connection = conn;
            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertAbsenceAlarmDefs]");
                insertCommand.CommandType = CommandType.StoredProcedure;

                // As an output parameter bound to the ID column, it lets the adapter write the key
                // returned by the procedure back into the new row after the insert, so the
                // in-memory row gets its database ID.
                insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID");
                // For a variable-length type, Size caps what is sent: a 250-character MESSAGE is
                // sent as its first 200 characters.
                insertCommand.Parameters.Add(MESSAGE_PARAM, SqlDbType.NVarChar, 200, "MESSAGE");
                // TinyInt holds 0 to 255, so PERIODS must fit that range; the size argument has no
                // effect for this fixed-length type.
                insertCommand.Parameters.Add(PERIODS_PARAM, SqlDbType.TinyInt, 3, "PERIODS");
                // Each of these three codes is a single character.
                insertCommand.Parameters.Add(PERIOD_TYPE_PARAM, SqlDbType.Char, 1, "PERIOD_TYPE");
                insertCommand.Parameters.Add(DIRECTION_PARAM, SqlDbType.Char, 1, "DIRECTION");
                insertCommand.Parameters.Add(FROM_POINT_PARAM, SqlDbType.Char, 1, "FROM_POINT");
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
                updateCommand = new SqlCommand("[UpdateAbsenceAlarmDefs]");
                updateCommand.CommandType = CommandType.StoredProcedure;

                // The procedure locates the row by its Original ID, so it still finds the stored
                // row if the ID column was changed in memory.
                updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID");
                updateCommand.Parameters.Add(MESSAGE_PARAM, SqlDbType.NVarChar, 200, "MESSAGE");
                updateCommand.Parameters.Add(PERIODS_PARAM, SqlDbType.TinyInt, 3, "PERIODS");
                updateCommand.Parameters.Add(PERIOD_TYPE_PARAM, SqlDbType.Char, 1, "PERIOD_TYPE");
                updateCommand.Parameters.Add(DIRECTION_PARAM, SqlDbType.Char, 1, "DIRECTION");
                updateCommand.Parameters.Add(FROM_POINT_PARAM, SqlDbType.Char, 1, "FROM_POINT");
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
                deleteCommand = new SqlCommand("[DeleteAbsenceAlarmDefs]");
                deleteCommand.CommandType = CommandType.StoredProcedure;
                // It is bound to the ID column so the adapter can fill it from deleted rows, and
                // DeleteAbsenceAlarmDefs sets its value by hand.
                deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
            } else {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }
            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;
            return deleteCommand;
        }
        #endregion

        #region public method

        public AbsenceAlarmDefs GetAbsenceAlarmDefs()
        {
            // The @ID filter gets no value in this overload.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            AbsenceAlarmDefs aabs = new AbsenceAlarmDefs();
            // Fill opens the connection itself when it is closed and closes it again afterwards,
            // so no explicit Open is needed here.
            dataAdapter.Fill(aabs);
            return aabs;
        }

        /// <summary>
        /// Return AbsenceAlarmDefs according the parameter.
        /// </summary>
        /// <param name="id">absenceAlarmDefID's id. The PK.</param>
        /// <returns>AbsenceAlarmDefs</returns>
        public AbsenceAlarmDefs GetAbsenceAlarmDefs(int id)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            // This value stays on the cached parameter until the next getSelectCommand call passes
            // it through CleanCommandParameters.
            dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

            AbsenceAlarmDefs absenceAlarmDef = new AbsenceAlarmDefs();
            dataAdapter.Fill(absenceAlarmDef);
            return absenceAlarmDef;
        }

        /// <summary>
        /// Update AbsenceAlarmDefs by absenceAlarmDefs's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="absenceAlarmDefs">absenceAlarmDef</param>
        public void UpdateAbsenceAlarmDefs(AbsenceAlarmDefs absenceAlarmDefs)
        {
            UpdateAbsenceAlarmDefs(absenceAlarmDefs, null);
        }

        /// <summary>
        /// Update AbsenceAlarmDefs by absenceAlarmDefs's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="absenceAlarmDefs">absenceAlarmDef</param>
        /// <param name="trans">SqlTransaction.</param>
        public void UpdateAbsenceAlarmDefs(AbsenceAlarmDefs absenceAlarmDefs, SqlTransaction trans)
        {
            // With a transaction, all three commands must run on the connection that owns it;
            // without one, the instance's own connection is used and Transaction is set to null.
            SqlConnection conn = (trans == null ? this.conn : trans.Connection);
            dataAdapter.InsertCommand = getInsertCommand(conn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
            // Inserts, updates and deletes are all dispatched from the data's row states in this
            // single call, with the commands assigned just above.
            DataHelper.UpdateSafely(dataAdapter, absenceAlarmDefs);
        }

        /// <summary>
        /// Delete one record in AbsenceAlarmDefs.
        /// </summary>
        /// <param name="id">absenceAlarmDefID's ID. The PK.</param>
        public void DeleteAbsenceAlarmDefs(int id)
        {
            // A null transaction makes this delete run on its own, outside any caller's
            // transaction.
            SqlCommand deleteCommand = getDeleteCommand(conn, null);
            deleteCommand.Parameters[ID_PARAM].Value = id;
            // The finally block closes the connection even when the procedure fails, so a later
            // call can open it again.
            try {
                conn.Open();
                // The affected-row count is discarded, so an id with no matching row finishes
                // without an error from this method.
                deleteCommand.ExecuteNonQuery();
            } finally {
                conn.Close();
            }
        }
        #endregion
    }
}
