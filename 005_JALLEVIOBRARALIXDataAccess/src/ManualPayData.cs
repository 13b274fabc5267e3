/*
 * Loads and saves manual pay entries in the MANUAL_PAY table shape through stored procedures for
 * select, insert, update and delete. Each instance owns one SqlConnection, one SqlDataAdapter and
 * four lazily built SqlCommand objects, and every public method rebinds the command it needs
 * before using it. The read methods differ only in which filter parameters they set on the one
 * select command: an employee, a department, or a list of employees queried one by one into a
 * single table. UpdateManualPay sends added, modified and deleted rows back in one adapter call,
 * and DeleteManualPay removes one entry by ID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
    /// <summary>
    /// ManualPayData data access class.
    /// </summary>
    public class ManualPayData
    {
        public const string ID_PARAM = "@ID";
        public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string DATE_PARAM = "@DATE";
		public const string TYPE_PARAM = "@TYPE";
		public const string NAME_PARAM = "@NAME";
        public const string MINUTES_PARAM = "@MINUTES";
        public const string PAYMENT_PARAM = "@PAYMENT";
		public const string NOTE_PARAM = "@NOTE";
        public const string START_DATE_PARAM = "@START_DATE";
        public const string END_DATE_PARAM = "@END_DATE";

        private SqlCommand selectCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;
        private SqlDataAdapter dataAdapter;
        private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

        public ManualPayData()
        {
            dataAdapter = new SqlDataAdapter();
            dataAdapter.TableMappings.Add("Table", "MANUAL_PAY");
        }


		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null) // Lazy Load.
			{
				selectCommand = new SqlCommand("[GetManualPay]");
                selectCommand.CommandType = CommandType.StoredProcedure;
                selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4);
                selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int,4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) // Lazy Load.
			{
				insertCommand = new SqlCommand("[InsertManualPay]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter: after each inserted row, the adapter writes the ID returned by
				// the procedure back into that row's ID column, because the command's default
				// UpdatedRowSource includes output parameters.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int,4, "ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int,4, "DEP_ID");
				insertCommand.Parameters.Add(DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
				insertCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
                insertCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
                insertCommand.Parameters.Add(PAYMENT_PARAM, SqlDbType.NVarChar, 50, "PAYMENT");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 127, "NOTE");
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
			if (updateCommand == null) // Lazy Load.
			{
				updateCommand = new SqlCommand("[UpdateManualPay]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Takes ID from the row's original version, so the procedure gets the key the row
				// was loaded with even if ID has been edited in the table since.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int,4, "ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4, "EMPLOYEE_ID");
                updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int,4, "DEP_ID");
                updateCommand.Parameters.Add(DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
                updateCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
                updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
                updateCommand.Parameters.Add(MINUTES_PARAM, SqlDbType.Int, 4, "MINUTES");
                updateCommand.Parameters.Add(PAYMENT_PARAM, SqlDbType.NVarChar, 50, "PAYMENT");
                updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 127, "NOTE");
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
			if (deleteCommand == null) // Lazy Load.
			{
				deleteCommand = new SqlCommand("[DeleteManualPay]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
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


        public ManualPay GetManualPay(int employeeID, DateTime startDate, DateTime endDate) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Only EMPLOYEE_ID and the dates are set; DEP_ID is not given a value here.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			ManualPay manualPayTable = new ManualPay();
			dataAdapter.Fill(manualPayTable);
			return manualPayTable;
		}


        public ManualPay GetEmployeeListManualPay(IList<DataRow> employeeList, 
                                                  DateTime startDate, 
                                                  DateTime endDate)
        {
            ManualPay returnTable = new ManualPay();
            int employeeID;
            // Each qualifying employee costs one round trip, and every Fill appends its rows to
            // returnTable. Example: three rows with one former employee and ShowFormerEmployees
            // off give two queries. An empty list gives an empty table and no query.
            foreach (DataRow dr in employeeList)
            {
                if (Configuration.Options.ShowFormerEmployees ||
                    !Employees.IsFormerEmployee(dr))
                {
                    // The cast requires EMPLOYEE_ID to hold a boxed int; DBNull or any other type
                    // throws InvalidCastException.
                    employeeID = (int)dr["EMPLOYEE_ID"];
                    // Fetched again on each pass, so the parameters go through the cleaning step
                    // before the next employee's values are set.
                    dataAdapter.SelectCommand = getSelectCommand(conn);
                    dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
                    dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
                    dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
                    dataAdapter.Fill(returnTable);
                }
            }

            return returnTable;
        }


		public ManualPay GetDepManualPay(int departmentID, DateTime startDate, DateTime endDate) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Filters by department instead; EMPLOYEE_ID is left unset on the shared select
			// command.
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			ManualPay manualPayTable = new ManualPay();
			dataAdapter.Fill(manualPayTable);
			return manualPayTable;
		}


        public void UpdateManualPay(ManualPay manualpay)
        {
            UpdateManualPay(manualpay, null);
        }

		public void UpdateManualPay(ManualPay manualpay, SqlTransaction trans) 
		{
			// Uses the transaction's connection when one is given, because enlisted commands must
			// run on it; with null, the instance connection is used and no transaction is
			// attached.
			SqlConnection xconn = (trans == null)? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(xconn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(xconn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(xconn, trans);
            // All three commands are bound before this call, so added, modified and deleted rows
            // each have a procedure; failure handling is left to UpdateSafely.
            DataHelper.UpdateSafely(dataAdapter, manualpay);
		}


		public void DeleteManualPay(int id)
		{
			// The null transaction detaches the cached command from any transaction an earlier
			// UpdateManualPay left on it.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[ID_PARAM].Value = id;
			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally 
			{
				// Closes the shared connection even when the procedure throws.
				conn.Close();
			}
		}
    }
}
