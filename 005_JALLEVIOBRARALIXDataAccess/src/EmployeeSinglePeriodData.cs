/*
 * Reads and saves employee single period rows through four stored procedures, using one
 * SqlDataAdapter whose commands are built once per instance and then reused. Each read gets the
 * select command, optionally sets the employee filter, and fills a new EmployeeSinglePeriods. Each
 * save points the insert, update and delete commands at either the instance's own connection or a
 * caller's transaction, then passes the adapter and the rows to DataHelper.UpdateSafely. The
 * single-row delete reuses the same cached delete command the adapter holds, so each call
 * re-targets that shared command's connection and transaction.
 */
using System;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess {
    public class EmployeeSinglePeriodData {
        public const string ID_PARAM = "@ID";
        public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
        public const string START_DATE_PARAM = "@START_DATE";
        public const string END_DATE_PARAM = "@END_DATE";

        /// <summary>
        /// Each command is created on first use and kept for the life of the instance; later calls
        /// pass it to DataAccessHelper.CleanCommandParameters and re-point its Connection and
        /// Transaction.
        /// </summary>
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;

        /// <summary>
        /// One connection per instance; Fill and the single-row delete open and close it, and saves
        /// without a transaction run on it too.
        /// </summary>
        private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

        private SqlDataAdapter dataAdapter;

        public EmployeeSinglePeriodData() {
            dataAdapter = new SqlDataAdapter();

            // Fill names the first result set "Table" by default; this mapping puts those rows
            // into the EMPLOYEE_SINGLE_PERIODS table of the target instead.
            dataAdapter.TableMappings.Add("Table", "EMPLOYEE_SINGLE_PERIODS");

        }

        private SqlCommand getSelectCommand(SqlConnection conn) {
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetEmployeeSinglePeriods]");
                selectCommand.CommandType = System.Data.CommandType.StoredProcedure;

                // Only the employee filter is declared here; the no-argument read never assigns it
                // a value.
                selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4);                }
            else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            selectCommand.Connection = conn;

            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertEmployeeSinglePeriods]");
                insertCommand.CommandType = System.Data.CommandType.StoredProcedure;

               // Output parameter mapped to the ID column, so after an inserted row is sent, the
               // value the procedure returns is written back into that row's ID.
               insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
                insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
                insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");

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
                updateCommand = new SqlCommand("[UpdateEmployeeSinglePeriods]");
                updateCommand.CommandType = System.Data.CommandType.StoredProcedure;

// Uses the Original row version, so the procedure receives the ID as it was loaded even if the ID
// was edited in memory.
updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
                updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
                updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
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
                deleteCommand = new SqlCommand("[DeleteEmployeeSinglePeriods]");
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



        public EmployeeSinglePeriods GetEmployeeSinglePeriods() {
            dataAdapter.SelectCommand = getSelectCommand(conn);

            EmployeeSinglePeriods result = new EmployeeSinglePeriods();
            dataAdapter.Fill(result);
            return result;
        }

        public EmployeeSinglePeriods GetEmployeeSinglePeriods(int employeeID) {
		dataAdapter.SelectCommand = getSelectCommand(conn);


            // For example, employeeID 42 runs GetEmployeeSinglePeriods with @EMPLOYEE_ID = 42.
            dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;            
            
            EmployeeSinglePeriods result = new EmployeeSinglePeriods();
            dataAdapter.Fill(result);
            return result;
        }


        public void UpdateEmployeeSinglePeriods(EmployeeSinglePeriods employeesingleperiods) {
            UpdateEmployeeSinglePeriods(employeesingleperiods, null);
        }

        public void UpdateEmployeeSinglePeriods(EmployeeSinglePeriods employeesingleperiods, SqlTransaction trans) {
            // A command enlisted in a transaction must run on that transaction's connection, so
            // trans.Connection is used; with no transaction the instance's own connection is used.
            SqlConnection readyConn = trans == null ? conn : trans.Connection;

            dataAdapter.InsertCommand = getInsertCommand(readyConn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(readyConn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(readyConn, trans);

            DataHelper.UpdateSafely(dataAdapter, employeesingleperiods);
        }

        public void DeleteEmployeeSinglePeriods(Int32 id) {
            // Passing null clears any transaction an earlier update call left on this shared
            // command, and points it back at the instance's own connection.
            SqlCommand cmd = getDeleteCommand(conn, null);

            cmd.Parameters[ID_PARAM].Value = id;

            try {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            finally {
                // The close sits in finally so the connection is released even when the procedure
                // throws.
                conn.Close();
            }
        }

    }
}
