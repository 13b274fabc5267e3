/*
 * Loads and saves salary shift role rows through stored procedures, with one SqlDataAdapter and
 * one SqlConnection per instance. Commands are built once, kept in fields, passed through
 * DataAccessHelper.CleanCommandParameters on reuse, and rebound to the current connection and
 * transaction on each request. Reads fill a new SalaryShiftRoles, optionally filtered by an
 * employee id. Saves set the adapter's insert, update and delete commands and pass it to
 * DataHelper.UpdateSafely, which picks the command for each changed row. Single deletes by ID run
 * the delete procedure directly.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
    /// <summary>
    /// Every public method sets the adapter's commands again before use, because the adapter and
    /// the cached commands are shared across calls on the same instance.
    /// </summary>
    public class SalaryShiftRoleData {

        //DBParameter
        public const string ID_PARAM = "@ID";
        public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
        public const string SALARY_ID_PARAM = "@SALARY_ID";
        public const string TIME_STRING_MARK_PARAM = "@TIME_STRING_MARK";
        public const string PAYMENT_PARAM = "@PAYMENT";

        //SQL Command
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;
        //DataAdapter
        private SqlDataAdapter dataAdapter;
        //SqlConnection
        private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
        public SalaryShiftRoleData()
        {
            this.dataAdapter = new SqlDataAdapter();
            // This maps the default "Table" result set name so Fill loads rows into
            // SALARY_SHIFT_ROLES.
            this.dataAdapter.TableMappings.Add("Table", "SALARY_SHIFT_ROLES");
        }
        #region Command

        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            // The command is built on first use only; later calls reuse the same parameter
            // objects, so callers set values after this returns.
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetSalaryShiftRoles]");
                selectCommand.CommandType = CommandType.StoredProcedure;
                // The select filters by employee and has no source column, because its value is
                // only ever set by GetSalaryShiftRoles(int).
                selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
            } else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }
            // The connection is reattached each time because one cached command serves every
            // caller.
            selectCommand.Connection = conn;
            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertSalaryShiftRoles]");
                insertCommand.CommandType = CommandType.StoredProcedure;

                // The output @ID is mapped to the ID column, so after each insert the adapter
                // copies the procedure's new key into the inserted row.
                insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(SALARY_ID_PARAM, SqlDbType.Int, 4, "SALARY_ID");
                // A Size of 1 sends at most one character, so "AB" is sent as "A".
                insertCommand.Parameters.Add(TIME_STRING_MARK_PARAM, SqlDbType.NVarChar, 1, "TIME_STRING_MARK");
                // PAYMENT is sent as text of up to 50 characters; longer values are cut to that
                // length.
                insertCommand.Parameters.Add(PAYMENT_PARAM, SqlDbType.NVarChar, 50, "PAYMENT");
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
                updateCommand = new SqlCommand("[UpdateSalaryShiftRoles]");
                updateCommand.CommandType = CommandType.StoredProcedure;

                // Original makes the procedure find the row by the ID it was loaded with, even if
                // ID has since been edited in memory.
                updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(SALARY_ID_PARAM, SqlDbType.Int, 4, "SALARY_ID");
                updateCommand.Parameters.Add(TIME_STRING_MARK_PARAM, SqlDbType.NVarChar, 1, "TIME_STRING_MARK");
                updateCommand.Parameters.Add(PAYMENT_PARAM, SqlDbType.NVarChar, 50, "PAYMENT");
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
                deleteCommand = new SqlCommand("[DeleteSalaryShiftRoles]");
                deleteCommand.CommandType = CommandType.StoredProcedure;
                // Bound to the ID column for adapter-driven deletes, and set by hand in
                // DeleteSalaryShiftRoles.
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

        public SalaryShiftRoles GetSalaryShiftRoles()
        {
            // This overload never assigns @EMPLOYEE_ID.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            SalaryShiftRoles aabs = new SalaryShiftRoles();
            // Fill opens and closes the connection itself when it starts closed.
            dataAdapter.Fill(aabs);
            return aabs;
        }

        /// <summary>
        /// Return SalaryShiftRoles according the parameter.
        /// </summary>
        /// <param name="employeeID">The employee's id.</param>
        /// <returns>SalaryShiftRoles</returns>
        public SalaryShiftRoles GetSalaryShiftRoles(int employeeID)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            // The employee filter stays on the cached parameter until getSelectCommand runs it
            // through CleanCommandParameters on the next read.
            dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;

            SalaryShiftRoles salaryshiftroles = new SalaryShiftRoles();
            dataAdapter.Fill(salaryshiftroles);
            return salaryshiftroles;
        }

        /// <summary>
        /// Update SalaryShiftRoles by salaryshiftroleID's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="salaryshiftroles">salaryshiftroleFrom the information.</param>
        public void UpdateSalaryShiftRoles(SalaryShiftRoles salaryshiftroles)
        {
            UpdateSalaryShiftRoles(salaryshiftroles, null);
        }

        /// <summary>
        /// Update SalaryShiftRoles by salaryshiftroleID's information. Exception will be threw if concurrency resource update.
        /// </summary>
        /// <param name="salaryshiftroles">salaryshiftroleFrom the information.</param>
        /// <param name="trans">SqlTransaction.</param>
        public void UpdateSalaryShiftRoles(SalaryShiftRoles salaryshiftroles, SqlTransaction trans)
        {
            // A transaction carries its own connection, and every command must use that one; a
            // null transaction falls back to this instance's connection.
            SqlConnection conn = (trans == null ? this.conn : trans.Connection);
            dataAdapter.InsertCommand = getInsertCommand(conn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
            // New, modified and deleted rows are all sent in this one call, each using the
            // matching command assigned above.
            DataHelper.UpdateSafely(dataAdapter, salaryshiftroles);
        }

        /// <summary>
        /// Delete one record in SalaryShiftRoles.
        /// </summary>
        /// <param name="id">salaryshiftroleID's id. The PK.</param>
        public void DeleteSalaryShiftRoles(int id)
        {
            // A null transaction runs this delete on its own, outside any transaction.
            SqlCommand deleteCommand = getDeleteCommand(conn, null);
            deleteCommand.Parameters[ID_PARAM].Value = id;
            // Closing in finally releases the connection even if the procedure throws.
            try {
                conn.Open();
                // The row count is ignored, so deleting an id that does not exist completes
                // without an error here.
                deleteCommand.ExecuteNonQuery();
            } finally {
                conn.Close();
            }
        }
        #endregion
    }
}
