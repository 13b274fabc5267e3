/*
 * Loads, sums and saves absence-reason rows through five stored procedures, using one
 * SqlDataAdapter and one connection per instance. Each get...Command helper builds its SqlCommand
 * on the first call, caches it in a field, and later hands the cached command back with a new
 * connection and transaction. The public read methods set that command as the adapter's
 * SelectCommand, fill a new Common.Data.AbsenceReasons table and return it. The per-employee sum
 * method merges each employee's result rows into one total by ID. The save path sets all three
 * write commands on the adapter before handing it to Common.Data.DataHelper.UpdateSafely.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
    public class AbsenceReasonData
    {
        /// <summary>
        /// Parameter names shared by the stored-procedure commands below. They are public, so
        /// callers can index Parameters with the same names the commands are built with.
        /// </summary>
        public const string ID_PARAM = "@ID";
        public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
        public const string NAME_PARAM = "@NAME";
        public const string NAME_EN_PARAM = "@NAME_EN";
        public const string CODE_PARAM = "@CODE";
        public const string CODE_EN_PARAM = "@CODE_EN";
        public const string TYPE_PARAM = "@TYPE";
        public const string IS_PART_TIME_PARAM = "@IS_PART_TIME";
        public const string IS_WORK_PARAM = "@IS_WORK";
        public const string IS_WORK_COST_PARAM = "@IS_WORK_COST";
        public const string SYSTEM_PARAM = "@SYSTEM";
        public const string PAY_PLAN_PARAM = "@PAY_PLAN";
        public const string PAY_OVER_AGREED_PARAM = "@PAY_OVER_AGREED";
        public const string PAY_OT_PARAM = "@PAY_OT";
        public const string PAY_UT_PARAM = "@PAY_UT";
        public const string PAY_SHIFT_PARAM = "@PAY_SHIFT";
        public const string PAY_OVERLAPPING_REG_TIME_PARAM = "@PAY_OVERLAPPING_REG_TIME";
        public const string REMOVE_TB_PARAM = "@REMOVE_TB";
        public const string COUNT_WORKDAYS_PARAM = "@COUNT_WORKDAYS";
        public const string COUNT_PREV_EVENT_DAYS_PARAM = "@COUNT_PREV_EVENT_DAYS";
        public const string HIDE_IN_REPORTS_PARAM = "@HIDE_IN_REPORTS";
        public const string EXCLUDE_HOLIDAYS_PARAM = "@EXCLUDE_HOLIDAYS";
        public const string PERIOD_TYPE_PARAM = "@PERIOD_TYPE";
        public const string PERIOD_START_TYPE_PARAM = "@PERIOD_START_TYPE";
        public const string PERIOD_START_MONTH_PARAM = "@PERIOD_START_MONTH";
        public const string PERIOD_START_DAY_PARAM = "@PERIOD_START_DAY";
        public const string DAY_COUNT_RULE_PARAM = "@DAY_COUNT_RULE";
        public const string MAX_DAYS_PER_ABSENCE_PARAM = "@MAX_DAYS_PER_ABSENCE";
        public const string MAX_ABSENCES_PARAM = "@MAX_ABSENCES";
        public const string FIRST_PERIOD_THRESHOLD_PARAM = "@FIRST_PERIOD_THRESHOLD";
        public const string FIRST_PERIOD_MIN_DAYS_PARAM = "@FIRST_PERIOD_MIN_DAYS";
        public const string DAY_DEF_AREA_PARAM = "@DAY_DEF_AREA";
        public const string MAX_TRANSFER_DAYS_PARAM = "@MAX_TRANSFER_DAYS";
        public const string MAX_TOTAL_TRANSFER_DAYS_PARAM = "@MAX_TOTAL_TRANSFER_DAYS";
        public const string MAX_TRANSFER_PERIODS_PARAM = "@MAX_TRANSFER_PERIODS";
        public const string MIN_CONT_DAYS_PARAM = "@MIN_CONT_DAYS";
        public const string CHILD_AGE_PARAM = "@CHILD_AGE";
        public const string CHILD_ILL_AGE_PARAM = "@CHILD_ILL_AGE";
        public const string CHILD_ILL_EXTRA_DAYS_PARAM = "@CHILD_ILL_EXTRA_DAYS";
        public const string SINGLE_PARENT_MULTIPLY_BY_PARAM = "@SINGLE_PARENT_MULTIPLY_BY";
        public const string VALID_PERIODS_PARAM = "@VALID_PERIODS";
        public const string VALID_PERIOD_TYPE_PARAM = "@VALID_PERIOD_TYPE";
        public const string VALID_MAX_EVENTS_PARAM = "@VALID_MAX_EVENTS";
        public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
        public const string DEP_ID_PARAM = "@DEP_ID";
        public const string DATE_FROM_PARAM = "@DATE_FROM";
        public const string DATE_TO_PARAM = "@DATE_TO";

        /// <summary>
        /// Commands are built lazily, each by its own get...Command helper, and reused by every
        /// later call on this instance. Parameters configured once therefore stay configured for
        /// the life of the object.
        /// </summary>
        SqlCommand selectCommand;
        SqlCommand selectSumCommand;
        SqlCommand insertCommand;
        SqlCommand updateCommand;
        SqlCommand deleteCommand;

        /// <summary>
        /// One adapter serves every read and write. Each public method overwrites whichever of its
        /// Select, Insert, Update or Delete commands it needs before use.
        /// </summary>
        SqlDataAdapter dataAdapter;
        /// <summary>
        /// Created from the configured connection string when the instance is built, but opened
        /// only by the adapter or by DeleteAbsenceReasons. Calls without a transaction run on this
        /// connection.
        /// </summary>
        SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

        public AbsenceReasonData()
        {
            dataAdapter = new SqlDataAdapter();
            // Maps the adapter's default source table name "Table" to ABSENCE_REASONS, so filled
            // results are matched to that table name.
            dataAdapter.TableMappings.Add("Table", "ABSENCE_REASONS");
        }

        private SqlCommand getSelectCommand(SqlConnection conn)
        {
            if (selectCommand == null)
            {
                selectCommand = new SqlCommand("[GetAbsenceReasons]");
                selectCommand.CommandType = System.Data.CommandType.StoredProcedure;
                selectCommand.Parameters.Add(ID_PARAM, System.Data.SqlDbType.Int, 4);
            }
            else
            {
                // On reuse the cached command goes through DataAccessHelper.CleanCommandParameters
                // instead of being rebuilt. Its parameter list stays intact, and callers then
                // assign only the values they need.
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

            // The connection is set again on every call, because the command object outlives any
            // single call.
            selectCommand.Connection = conn;
            return selectCommand;
        }

        /// <summary>
        /// Builds the sum command with four inputs: employee ID, department ID and a date range.
        /// getAbsenceReasonSum always sets both dates but only one of the two IDs.
        /// </summary>
        private SqlCommand getSelectSumCommand(SqlConnection conn)
        {
            if (selectSumCommand == null)
            {
                selectSumCommand = new SqlCommand("[GetAbsenceReasonSum]");
                selectSumCommand.CommandType = System.Data.CommandType.StoredProcedure;
                selectSumCommand.Parameters.Add(EMPLOYEE_ID_PARAM, System.Data.SqlDbType.Int, 4);
                selectSumCommand.Parameters.Add(DEP_ID_PARAM, System.Data.SqlDbType.Int, 4);
                selectSumCommand.Parameters.Add(DATE_FROM_PARAM, System.Data.SqlDbType.DateTime, 8);
                selectSumCommand.Parameters.Add(DATE_TO_PARAM, System.Data.SqlDbType.DateTime, 8);
            }
            else
            {
                // getAbsenceReasonSum leaves one ID parameter unset on each call. What that
                // parameter holds after an earlier call with the other ID therefore depends on
                // this cleaning step.
                DataAccessHelper.CleanCommandParameters(selectSumCommand);
            }

            selectSumCommand.Connection = conn;
            return selectSumCommand;
        }

        /// <summary>
        /// Each parameter is bound to the DataRow column of the same name, so the adapter copies
        /// the row's current values in for every added row.
        /// </summary>
        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (insertCommand == null)
            {
                insertCommand = new SqlCommand("[InsertAbsenceReasons]");
                insertCommand.CommandType = System.Data.CommandType.StoredProcedure;
                // @ID is an Output parameter. The identity that the insert procedure returns is
                // written back into the new row's ID column, so later updates and deletes of that
                // row use the database key.
                insertCommand.Parameters.Add(ID_PARAM, System.Data.SqlDbType.Int, 4, "ID").Direction = System.Data.ParameterDirection.Output;
                insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, System.Data.SqlDbType.NVarChar, 2, "COUNTRY_CODE");
                insertCommand.Parameters.Add(NAME_PARAM, System.Data.SqlDbType.NVarChar, 50, "NAME");
                insertCommand.Parameters.Add(NAME_EN_PARAM, System.Data.SqlDbType.NVarChar, 50, "NAME_EN");
                insertCommand.Parameters.Add(CODE_PARAM, System.Data.SqlDbType.NVarChar, 2, "CODE");
                insertCommand.Parameters.Add(CODE_EN_PARAM, System.Data.SqlDbType.NVarChar, 2, "CODE_EN");
                insertCommand.Parameters.Add(TYPE_PARAM, System.Data.SqlDbType.Int, 4, "TYPE");
                insertCommand.Parameters.Add(IS_PART_TIME_PARAM, System.Data.SqlDbType.Bit, 1, "IS_PART_TIME");
                insertCommand.Parameters.Add(IS_WORK_PARAM, System.Data.SqlDbType.Bit, 1, "IS_WORK");
                insertCommand.Parameters.Add(IS_WORK_COST_PARAM, System.Data.SqlDbType.Bit, 1, "IS_WORK_COST");
                insertCommand.Parameters.Add(SYSTEM_PARAM, System.Data.SqlDbType.Bit, 1, "SYSTEM");
                insertCommand.Parameters.Add(PAY_PLAN_PARAM, System.Data.SqlDbType.NVarChar, 100, "PAY_PLAN");
                insertCommand.Parameters.Add(PAY_OVER_AGREED_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OVER_AGREED");
                insertCommand.Parameters.Add(PAY_OT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OT");
                insertCommand.Parameters.Add(PAY_UT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_UT");
                insertCommand.Parameters.Add(PAY_SHIFT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_SHIFT");
                insertCommand.Parameters.Add(PAY_OVERLAPPING_REG_TIME_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OVERLAPPING_REG_TIME");
                insertCommand.Parameters.Add(REMOVE_TB_PARAM, System.Data.SqlDbType.Bit, 1, "REMOVE_TB");
                insertCommand.Parameters.Add(COUNT_WORKDAYS_PARAM, System.Data.SqlDbType.Bit, 1, "COUNT_WORKDAYS");
                // Counter-style fields go in as TinyInt, which holds 0 to 255. A row value outside
                // that range fails when the adapter sends the row.
                insertCommand.Parameters.Add(COUNT_PREV_EVENT_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "COUNT_PREV_EVENT_DAYS");
                insertCommand.Parameters.Add(HIDE_IN_REPORTS_PARAM, System.Data.SqlDbType.Bit, 1, "HIDE_IN_REPORTS");
                insertCommand.Parameters.Add(EXCLUDE_HOLIDAYS_PARAM, System.Data.SqlDbType.Bit, 1, "EXCLUDE_HOLIDAYS");
                insertCommand.Parameters.Add(PERIOD_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "PERIOD_TYPE");
                insertCommand.Parameters.Add(PERIOD_START_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "PERIOD_START_TYPE");
                insertCommand.Parameters.Add(PERIOD_START_MONTH_PARAM, System.Data.SqlDbType.TinyInt, 1, "PERIOD_START_MONTH");
                insertCommand.Parameters.Add(PERIOD_START_DAY_PARAM, System.Data.SqlDbType.TinyInt, 1, "PERIOD_START_DAY");
                insertCommand.Parameters.Add(DAY_COUNT_RULE_PARAM, System.Data.SqlDbType.NVarChar, 50, "DAY_COUNT_RULE");
                insertCommand.Parameters.Add(MAX_DAYS_PER_ABSENCE_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_DAYS_PER_ABSENCE");
                insertCommand.Parameters.Add(MAX_ABSENCES_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_ABSENCES");
                insertCommand.Parameters.Add(FIRST_PERIOD_THRESHOLD_PARAM, System.Data.SqlDbType.TinyInt, 1, "FIRST_PERIOD_THRESHOLD");
                insertCommand.Parameters.Add(FIRST_PERIOD_MIN_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "FIRST_PERIOD_MIN_DAYS");
                insertCommand.Parameters.Add(DAY_DEF_AREA_PARAM, System.Data.SqlDbType.NVarChar, 50, "DAY_DEF_AREA");
                insertCommand.Parameters.Add(MAX_TRANSFER_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TRANSFER_DAYS");
                insertCommand.Parameters.Add(MAX_TOTAL_TRANSFER_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TOTAL_TRANSFER_DAYS");
                insertCommand.Parameters.Add(MAX_TRANSFER_PERIODS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TRANSFER_PERIODS");
                insertCommand.Parameters.Add(MIN_CONT_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MIN_CONT_DAYS");
                insertCommand.Parameters.Add(CHILD_AGE_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_AGE");
                insertCommand.Parameters.Add(CHILD_ILL_AGE_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_ILL_AGE");
                insertCommand.Parameters.Add(CHILD_ILL_EXTRA_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_ILL_EXTRA_DAYS");
                insertCommand.Parameters.Add(SINGLE_PARENT_MULTIPLY_BY_PARAM, System.Data.SqlDbType.TinyInt, 1, "SINGLE_PARENT_MULTIPLY_BY");
                insertCommand.Parameters.Add(VALID_PERIODS_PARAM, System.Data.SqlDbType.TinyInt, 1, "VALID_PERIODS");
                insertCommand.Parameters.Add(VALID_PERIOD_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "VALID_PERIOD_TYPE");
                // The parameter list must stay in step with getUpdateCommand's list and with the
                // procedures' signatures. Both commands read the same columns, differing only in
                // how @ID is sourced.
                insertCommand.Parameters.Add(VALID_MAX_EVENTS_PARAM, System.Data.SqlDbType.TinyInt, 1, "VALID_MAX_EVENTS");
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(insertCommand);
            }

            insertCommand.Connection = conn;
            // The transaction is assigned even when null. A command reused after a transactional
            // save therefore does not keep the old transaction.
            insertCommand.Transaction = trans;
            return insertCommand;
        }

        private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
        {
            if (updateCommand == null)
            {
                updateCommand = new SqlCommand("[UpdateAbsenceReasons]");
                updateCommand.CommandType = System.Data.CommandType.StoredProcedure;
                // @ID reads the row's Original version. The procedure locates the stored row by
                // the key it was loaded with, even if the ID column was changed in memory.
                updateCommand.Parameters.Add(ID_PARAM, System.Data.SqlDbType.Int, 4, "ID").SourceVersion = System.Data.DataRowVersion.Original;
                updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, System.Data.SqlDbType.NVarChar, 2, "COUNTRY_CODE");
                updateCommand.Parameters.Add(NAME_PARAM, System.Data.SqlDbType.NVarChar, 50, "NAME");
                updateCommand.Parameters.Add(NAME_EN_PARAM, System.Data.SqlDbType.NVarChar, 50, "NAME_EN");
                updateCommand.Parameters.Add(CODE_PARAM, System.Data.SqlDbType.NVarChar, 2, "CODE");
                updateCommand.Parameters.Add(CODE_EN_PARAM, System.Data.SqlDbType.NVarChar, 2, "CODE_EN");
                updateCommand.Parameters.Add(TYPE_PARAM, System.Data.SqlDbType.Int, 4, "TYPE");
                updateCommand.Parameters.Add(IS_PART_TIME_PARAM, System.Data.SqlDbType.Bit, 1, "IS_PART_TIME");
                updateCommand.Parameters.Add(IS_WORK_PARAM, System.Data.SqlDbType.Bit, 1, "IS_WORK");
                updateCommand.Parameters.Add(IS_WORK_COST_PARAM, System.Data.SqlDbType.Bit, 1, "IS_WORK_COST");
                updateCommand.Parameters.Add(SYSTEM_PARAM, System.Data.SqlDbType.Bit, 1, "SYSTEM");
                updateCommand.Parameters.Add(PAY_PLAN_PARAM, System.Data.SqlDbType.NVarChar, 100, "PAY_PLAN");
                updateCommand.Parameters.Add(PAY_OVER_AGREED_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OVER_AGREED");
                updateCommand.Parameters.Add(PAY_OT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OT");
                updateCommand.Parameters.Add(PAY_UT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_UT");
                updateCommand.Parameters.Add(PAY_SHIFT_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_SHIFT");
                updateCommand.Parameters.Add(PAY_OVERLAPPING_REG_TIME_PARAM, System.Data.SqlDbType.Bit, 1, "PAY_OVERLAPPING_REG_TIME");
                updateCommand.Parameters.Add(REMOVE_TB_PARAM, System.Data.SqlDbType.Bit, 1, "REMOVE_TB");
                updateCommand.Parameters.Add(COUNT_WORKDAYS_PARAM, System.Data.SqlDbType.Bit, 1, "COUNT_WORKDAYS");
                updateCommand.Parameters.Add(COUNT_PREV_EVENT_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "COUNT_PREV_EVENT_DAYS");
                updateCommand.Parameters.Add(HIDE_IN_REPORTS_PARAM, System.Data.SqlDbType.Bit, 1, "HIDE_IN_REPORTS");
                updateCommand.Parameters.Add(EXCLUDE_HOLIDAYS_PARAM, System.Data.SqlDbType.Bit, 1, "EXCLUDE_HOLIDAYS");
                updateCommand.Parameters.Add(PERIOD_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "PERIOD_TYPE");
                updateCommand.Parameters.Add(PERIOD_START_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "PERIOD_START_TYPE");
                updateCommand.Parameters.Add(PERIOD_START_MONTH_PARAM, System.Data.SqlDbType.TinyInt, 1, "PERIOD_START_MONTH");
                updateCommand.Parameters.Add(PERIOD_START_DAY_PARAM, System.Data.SqlDbType.TinyInt, 1, "PERIOD_START_DAY");
                updateCommand.Parameters.Add(DAY_COUNT_RULE_PARAM, System.Data.SqlDbType.NVarChar, 50, "DAY_COUNT_RULE");
                updateCommand.Parameters.Add(MAX_DAYS_PER_ABSENCE_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_DAYS_PER_ABSENCE");
                updateCommand.Parameters.Add(MAX_ABSENCES_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_ABSENCES");
                updateCommand.Parameters.Add(FIRST_PERIOD_THRESHOLD_PARAM, System.Data.SqlDbType.TinyInt, 1, "FIRST_PERIOD_THRESHOLD");
                updateCommand.Parameters.Add(FIRST_PERIOD_MIN_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "FIRST_PERIOD_MIN_DAYS");
                updateCommand.Parameters.Add(DAY_DEF_AREA_PARAM, System.Data.SqlDbType.NVarChar, 50, "DAY_DEF_AREA");
                updateCommand.Parameters.Add(MAX_TRANSFER_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TRANSFER_DAYS");
                updateCommand.Parameters.Add(MAX_TOTAL_TRANSFER_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TOTAL_TRANSFER_DAYS");
                updateCommand.Parameters.Add(MAX_TRANSFER_PERIODS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MAX_TRANSFER_PERIODS");
                updateCommand.Parameters.Add(MIN_CONT_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "MIN_CONT_DAYS");
                updateCommand.Parameters.Add(CHILD_AGE_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_AGE");
                updateCommand.Parameters.Add(CHILD_ILL_AGE_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_ILL_AGE");
                updateCommand.Parameters.Add(CHILD_ILL_EXTRA_DAYS_PARAM, System.Data.SqlDbType.TinyInt, 1, "CHILD_ILL_EXTRA_DAYS");
                updateCommand.Parameters.Add(SINGLE_PARENT_MULTIPLY_BY_PARAM, System.Data.SqlDbType.TinyInt, 1, "SINGLE_PARENT_MULTIPLY_BY");
                updateCommand.Parameters.Add(VALID_PERIODS_PARAM, System.Data.SqlDbType.TinyInt, 1, "VALID_PERIODS");
                updateCommand.Parameters.Add(VALID_PERIOD_TYPE_PARAM, System.Data.SqlDbType.NVarChar, 1, "VALID_PERIOD_TYPE");
                updateCommand.Parameters.Add(VALID_MAX_EVENTS_PARAM, System.Data.SqlDbType.TinyInt, 1, "VALID_MAX_EVENTS");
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
                deleteCommand = new SqlCommand("[DeleteAbsenceReasons]");
                deleteCommand.CommandType = System.Data.CommandType.StoredProcedure;
                deleteCommand.Parameters.Add(ID_PARAM, System.Data.SqlDbType.Int, 4, "ID");
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }

            deleteCommand.Connection = conn;
            deleteCommand.Transaction = trans;
            return deleteCommand;
        }

        public Common.Data.AbsenceReasons GetAbsenceReasons()
        {
            // Fill opens the connection if it is closed and closes it again afterwards, so no
            // explicit Open or Close is needed here.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            Common.Data.AbsenceReasons t = new Common.Data.AbsenceReasons();
            dataAdapter.Fill(t);
            return t;
        }

        public Common.Data.AbsenceReasons GetAbsenceReasons(int id)
        {
            dataAdapter.SelectCommand = getSelectCommand(conn);
            dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

            Common.Data.AbsenceReasons absencereasons = new Common.Data.AbsenceReasons();
            dataAdapter.Fill(absencereasons);
            return absencereasons;
        }

        /// <summary>
        /// Each row of employeeList must have an EMPLOYEE_ID column holding a boxed int; any other
        /// value fails at the cast. Each employee's totals are fetched with a separate
        /// GetEmployeeAbsenceReasonSum call and merged. An empty list returns an empty table with
        /// no database call.
        /// </summary>
        public Common.Data.AbsenceReasons GetEmployeeListAbsenceReasonSum(IList<System.Data.DataRow> employeeList,
            DateTime startDate, DateTime endDate)
        {
            Common.Data.AbsenceReasons totalSum = new Common.Data.AbsenceReasons();
            int employeeID;
            Common.Data.AbsenceReasons sum;
            foreach (System.Data.DataRow r in employeeList)
            {
                // Each iteration overwrites the adapter's SelectCommand and the sum command's
                // parameter values. The loop therefore depends on the fetch and merge for one
                // employee finishing before the next employee's fetch starts.
                employeeID = (int)r["EMPLOYEE_ID"];
                sum = GetEmployeeAbsenceReasonSum(employeeID,startDate,endDate);
                addAbsenceReasonSum(ref totalSum, sum);
            }

            return totalSum;
        }

        /// <summary>
        /// Merges one employee's per-reason rows into the running total, keyed by the reason ID.
        /// Rows.Find needs a primary key on the AbsenceReasons table, and without one it throws.
        /// </summary>
        private void addAbsenceReasonSum(ref Common.Data.AbsenceReasons totalSum,
            Common.Data.AbsenceReasons employeeSum)
        {
            int ID;
            System.Data.DataRow r1;
            foreach (System.Data.DataRow r in employeeSum.Rows)
            {
                ID = (int)r["ID"];
                r1 = totalSum.Rows.Find(ID);

                if (r1 != null)
                {
                    // Adds counts to an existing reason. If the total holds DAY_COUNT 3,
                    // HOUR_COUNT 22.5 and ABSENCE_COUNT 1, and this employee has 2, 15.0 and 1,
                    // the row becomes 5, 37.5 and 2. A DBNull in any of these columns makes the
                    // cast throw.
                    r1["DAY_COUNT"] = (int)r1["DAY_COUNT"] +  (int)r["DAY_COUNT"];
                    r1["HOUR_COUNT"] = (double)r1["HOUR_COUNT"] + (double)r["HOUR_COUNT"];
                    r1["ABSENCE_COUNT"] = (int)r1["ABSENCE_COUNT"] + (int)r["ABSENCE_COUNT"];
                }
                else
                {
                    // The first time a reason appears, its values are copied into a new row of
                    // totalSum by position. The source and target tables must have the same column
                    // order, which holds when both are AbsenceReasons tables.
                    totalSum.Rows.Add(r.ItemArray);
                }
            }
        }

        public Common.Data.AbsenceReasons GetEmployeeAbsenceReasonSum(int employeeID, DateTime startDate, DateTime endDate)
        {
            return getAbsenceReasonSum(employeeID, -1, startDate, endDate);
        }

        public Common.Data.AbsenceReasons GetDepartmentAbsenceReasonSum(int departmentID, DateTime startDate, DateTime endDate)
        {
            return getAbsenceReasonSum(-1, departmentID, startDate, endDate);
        }

        private Common.Data.AbsenceReasons getAbsenceReasonSum(int employeeID, int departmentID, DateTime startDate, DateTime endDate)
        {
            dataAdapter.SelectCommand = getSelectSumCommand(conn);
            if (employeeID != -1)
            {
                dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
            }
            if (departmentID != -1)
            {
                dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
            }

            // Both dates are passed exactly as given, including their time-of-day parts. This
            // method neither checks nor reorders the range.
            dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
            dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;

            Common.Data.AbsenceReasons absencereasons = new Common.Data.AbsenceReasons();
            dataAdapter.Fill(absencereasons);
            return absencereasons;
        }

        /// <summary>
        /// Saves without a transaction, using the instance's own connection.
        /// </summary>
        public void UpdateAbsenceReasons(Common.Data.AbsenceReasons absencereasons)
        {
            UpdateAbsenceReasons(absencereasons, null);
        }

        public void UpdateAbsenceReasons(Common.Data.AbsenceReasons absencereasons, SqlTransaction trans)
        {
            // Inside a transaction, the commands must run on the transaction's own connection; a
            // command whose transaction belongs to a different connection fails when it executes.
            // Without a transaction, the instance connection is used.
            SqlConnection conn = trans == null ? this.conn : trans.Connection;

            dataAdapter.InsertCommand = getInsertCommand(conn, trans);
            dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
            // All three write commands are set before the adapter is handed over. A table holding
            // added, modified and deleted rows then has a command for every row state.
            dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
            Common.Data.DataHelper.UpdateSafely(dataAdapter, absencereasons);
        }

        /// <summary>
        /// Deletes one reason by key outside any transaction, running the delete procedure directly
        /// instead of through the adapter.
        /// </summary>
        public void DeleteAbsenceReasons(int id)
        {
            SqlCommand deleteCommand = getDeleteCommand(conn, null);
            deleteCommand.Parameters[ID_PARAM].Value = id;

            try
            {
                // The connection is opened explicitly because ExecuteNonQuery, unlike Fill, does
                // not open it. If the instance connection is already open at this point, Open
                // throws.
                conn.Open();
                deleteCommand.ExecuteNonQuery();
            }
            finally
            {
                // Closing in finally returns the shared connection to the closed state even when
                // the delete throws. The adapter-based methods expect that state, so they manage
                // opening and closing themselves.
                conn.Close();
            }
        }
    }
}
