/*
 * Reads and saves salary account rows through four stored procedures, using one SqlDataAdapter and
 * commands built once per instance. A row carries account and pay period types, a pay period name,
 * parameters text, an area, a special day date, an internal account number, an export account id
 * and a description, each mapped to a same-named column. Reads may filter by ID and fill a new
 * SalaryAccounts. Saves bind the commands to the instance's connection or to a caller's
 * transaction and pass the rows to DataHelper.UpdateSafely. The single-row delete reuses the
 * cached delete command the adapter also holds.
 */
using System;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess {
    public class SalaryAccountData {
        public const string ID_PARAM = "@ID";
        public const string ACCOUNT_TYPE_PARAM = "@ACCOUNT_TYPE";
        public const string PAY_PERIOD_TYPE_PARAM = "@PAY_PERIOD_TYPE";
        public const string PAY_PERIOD_NAME_PARAM = "@PAY_PERIOD_NAME";
        public const string PARAMETERS_PARAM = "@PARAMETERS";
        public const string AREA_PARAM = "@AREA";
        public const string SPECIAL_DAY_DATE_PARAM = "@SPECIAL_DAY_DATE";
        public const string INTERN_ACCOUNT_ID_PARAM = "@INTERN_ACCOUNT_ID";
        public const string EXPORT_ACCOUNT_ID_PARAM = "@EXPORT_ACCOUNT_ID";
        public const string DESCRIPTION_PARAM = "@DESCRIPTION";

        /// <summary>
        /// Each command is created on first request and reused after that, with its parameters
        /// passed through DataAccessHelper.CleanCommandParameters and its connection and
        /// transaction set again.
        /// </summary>
        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;

        /// <summary>
        /// Owned by this instance; reads, the single-row delete and saves without a transaction all
        /// run on it.
        /// </summary>
        private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

        private SqlDataAdapter dataAdapter;

        public SalaryAccountData() {
            dataAdapter = new SqlDataAdapter();

            // Fill's first result set, named "Table" by default, lands in the SALARY_ACCOUNTS
            // table of the target.
            dataAdapter.TableMappings.Add("Table", "SALARY_ACCOUNTS");

        }

        private SqlCommand getSelectCommand(SqlConnection conn) {
            if (selectCommand == null) {
                selectCommand = new SqlCommand("[GetSalaryAccounts]");
                selectCommand.CommandType = System.Data.CommandType.StoredProcedure;

                // The select procedure takes only an ID; the no-argument read leaves it without a
                // value.
                selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);            }
            else {
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            selectCommand.Connection = conn;

            return selectCommand;
        }

        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
            if (insertCommand == null) {
                insertCommand = new SqlCommand("[InsertSalaryAccounts]");
                insertCommand.CommandType = System.Data.CommandType.StoredProcedure;

               // Output parameter bound to ID, so the key returned by the insert procedure is
               // written back into the inserted row.
               insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(ACCOUNT_TYPE_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_TYPE");
                insertCommand.Parameters.Add(PAY_PERIOD_TYPE_PARAM, SqlDbType.NVarChar, 50, "PAY_PERIOD_TYPE");
                insertCommand.Parameters.Add(PAY_PERIOD_NAME_PARAM, SqlDbType.NVarChar, 50, "PAY_PERIOD_NAME");
                // Each of the five text fields above is sent with at most 50 characters.
                insertCommand.Parameters.Add(PARAMETERS_PARAM, SqlDbType.NVarChar, 50, "PARAMETERS");
                insertCommand.Parameters.Add(AREA_PARAM, SqlDbType.NVarChar, 50, "AREA");
                // DateTime parameters are declared with size 8.
                insertCommand.Parameters.Add(SPECIAL_DAY_DATE_PARAM, SqlDbType.DateTime, 8, "SPECIAL_DAY_DATE");
                // The internal account is sent as an integer, while the export account id just
                // below is text of up to 50 characters.
                insertCommand.Parameters.Add(INTERN_ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "INTERN_ACCOUNT_ID");
                insertCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
                // DESCRIPTION allows up to 150 characters, more than the other text fields.
                insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 150, "DESCRIPTION");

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
                updateCommand = new SqlCommand("[UpdateSalaryAccounts]");
                updateCommand.CommandType = System.Data.CommandType.StoredProcedure;

// Uses the Original row version of ID, so the procedure targets the record as loaded even if ID
// was changed in memory.
updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(ACCOUNT_TYPE_PARAM, SqlDbType.NVarChar, 50, "ACCOUNT_TYPE");
                updateCommand.Parameters.Add(PAY_PERIOD_TYPE_PARAM, SqlDbType.NVarChar, 50, "PAY_PERIOD_TYPE");
                updateCommand.Parameters.Add(PAY_PERIOD_NAME_PARAM, SqlDbType.NVarChar, 50, "PAY_PERIOD_NAME");
                updateCommand.Parameters.Add(PARAMETERS_PARAM, SqlDbType.NVarChar, 50, "PARAMETERS");
                updateCommand.Parameters.Add(AREA_PARAM, SqlDbType.NVarChar, 50, "AREA");
                updateCommand.Parameters.Add(SPECIAL_DAY_DATE_PARAM, SqlDbType.DateTime, 8, "SPECIAL_DAY_DATE");
                updateCommand.Parameters.Add(INTERN_ACCOUNT_ID_PARAM, SqlDbType.Int, 4, "INTERN_ACCOUNT_ID");
                updateCommand.Parameters.Add(EXPORT_ACCOUNT_ID_PARAM, SqlDbType.NVarChar, 50, "EXPORT_ACCOUNT_ID");
                updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 150, "DESCRIPTION");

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
                deleteCommand = new SqlCommand("[DeleteSalaryAccounts]");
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



        public SalaryAccounts GetSalaryAccounts() {
            dataAdapter.SelectCommand = getSelectCommand(conn);

            SalaryAccounts result = new SalaryAccounts();
            dataAdapter.Fill(result);
            return result;
        }

        public SalaryAccounts GetSalaryAccounts(int id) {
		dataAdapter.SelectCommand = getSelectCommand(conn);


            // For example, id 12 runs GetSalaryAccounts with @ID = 12.
            dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;            
            
            SalaryAccounts result = new SalaryAccounts();
            dataAdapter.Fill(result);
            return result;
        }


        public void UpdateSalaryAccounts(SalaryAccounts salaryaccounts) {
            UpdateSalaryAccounts(salaryaccounts, null);
        }

        public void UpdateSalaryAccounts(SalaryAccounts salaryaccounts, SqlTransaction trans) {
            // A command enlisted in a transaction must use that transaction's connection; without
            // one, the instance's connection is used.
            SqlConnection readyConn = trans == null ? conn : trans.Connection;

            dataAdapter.InsertCommand = getInsertCommand(readyConn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(readyConn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(readyConn, trans);

            DataHelper.UpdateSafely(dataAdapter, salaryaccounts);
        }

        public void DeleteSalaryAccounts(Int32 id) {
            // Null clears any transaction a previous UpdateSalaryAccounts call left on this shared
            // command and points it back at the own connection.
            SqlCommand cmd = getDeleteCommand(conn, null);

            cmd.Parameters[ID_PARAM].Value = id;

            try {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            finally {
                // The finally block closes the connection even when ExecuteNonQuery throws.
                conn.Close();
            }
        }

    }
}
