/*
 * Loads and saves registration details shaped as REG_DETAILS through stored procedures. Each
 * instance owns one connection, one adapter and lazily built commands, and each command is rebound
 * to a connection and transaction whenever it is fetched. Reads go either through the single
 * select command, filtered by employee, by department or not at all, or through a second select
 * command that takes a whole list of employee IDs as one string. The list path builds that string
 * from the employee rows that pass the former-employee filter and hands it to
 * DataAccessHelper.FillByIDList. Writes go through UpdateRegDetails for a whole table or
 * DeleteRegDetails for one ID.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
    /// <summary>
    /// RegDetailData data access class.
    /// </summary>
    public class RegDetailData
    {
        public const string REG_DETAIL_ID_PARAM = "@REG_DETAIL_ID";
        public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
        public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string REG_DATE_PARAM = "@REG_DATE";
		public const string PLANNED_PARAM = "@PLANNED";
		public const string NOTE_PARAM = "@NOTE";
        public const string START_DATE_PARAM = "@START_DATE";
        public const string END_DATE_PARAM = "@END_DATE";
        public const string APPROVED_BY_PARAM = "@APPROVED_BY";
        public const string ADD_TO_TIMEBANK_PARAM = "@ADD_TO_TIMEBANK";

        private SqlCommand selectCommand;
        private SqlCommand selectMultipleCommand;
        private SqlCommand insertCommand;
        private SqlCommand updateCommand;
        private SqlCommand deleteCommand;
        private SqlDataAdapter dataAdapter;
        /// <summary>
        /// One connection per instance, shared by every read and by DeleteRegDetails; reads let the
        /// adapter open and close it.
        /// </summary>
        private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

        public RegDetailData()
        {
            dataAdapter = new SqlDataAdapter();
            dataAdapter.TableMappings.Add("Table", "REG_DETAILS");
        }


		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null) // Lazy Load.
			{
				selectCommand = new SqlCommand("[GetRegDetails]");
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

        private SqlCommand getMultipleEmplSelectCommand(SqlConnection conn)
        {
            if (selectMultipleCommand == null) // Lazy Load.
            {
                // Unlike the single select command, this one has no employee or department ID
                // parameter; IDs arrive only through the list string.
                selectMultipleCommand = new SqlCommand("[GetRegDetailsMultipleEmpl]");
                selectMultipleCommand.CommandType = CommandType.StoredProcedure;
                // The employee IDs go as one comma-separated string, limited to 4000 characters,
                // so a very long list is sent in parts of that size.
                selectMultipleCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar,4000);
                selectMultipleCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
                selectMultipleCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
            }
            else
            {
                DataAccessHelper.CleanCommandParameters(selectMultipleCommand);
            }
            selectMultipleCommand.Connection = conn;
            return selectMultipleCommand;
        }

		
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) // Lazy Load.
			{
				insertCommand = new SqlCommand("[InsertRegDetails]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter: the adapter copies the REG_DETAIL_ID returned by the procedure
				// into each inserted row, so new rows carry their database key after the update.
				insertCommand.Parameters.Add(REG_DETAIL_ID_PARAM, SqlDbType.Int,4, "REG_DETAIL_ID").Direction = ParameterDirection.Output;
                insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int,4, "DEP_ID");
				insertCommand.Parameters.Add(REG_DATE_PARAM, SqlDbType.DateTime, 8, "REG_DATE");
				insertCommand.Parameters.Add(PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 256, "NOTE");
                insertCommand.Parameters.Add(APPROVED_BY_PARAM, SqlDbType.NVarChar, 50, "APPROVED_BY");
                // ADD_TO_TIMEBANK is sent as text of up to 10 characters.
                insertCommand.Parameters.Add(ADD_TO_TIMEBANK_PARAM, SqlDbType.NVarChar, 10, "ADD_TO_TIMEBANK");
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
				updateCommand = new SqlCommand("[UpdateRegDetails]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Read from the row's original version, so an edited REG_DETAIL_ID still
				// identifies the stored row the table was loaded from.
				updateCommand.Parameters.Add(REG_DETAIL_ID_PARAM, SqlDbType.Int,4, "REG_DETAIL_ID").SourceVersion = DataRowVersion.Original;
                updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4, "EMPLOYEE_ID");
                updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int,4, "DEP_ID");
                updateCommand.Parameters.Add(REG_DATE_PARAM, SqlDbType.DateTime, 8, "REG_DATE");
                updateCommand.Parameters.Add(PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
                updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 256, "NOTE");
                updateCommand.Parameters.Add(APPROVED_BY_PARAM, SqlDbType.NVarChar, 50, "APPROVED_BY");
                updateCommand.Parameters.Add(ADD_TO_TIMEBANK_PARAM, SqlDbType.NVarChar, 10, "ADD_TO_TIMEBANK");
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
				deleteCommand = new SqlCommand("[DeleteRegDetails]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(REG_DETAIL_ID_PARAM, SqlDbType.Int, 4, "REG_DETAIL_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}


        public RegDetails GetRegDetails() 
		{
			// No filter parameter is set, so the procedure gets the select parameters as the
			// cleaning step left them or, on first use, with no values.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			RegDetails registrations = new RegDetails();
            dataAdapter.Fill(registrations);
			return registrations;
		}


        public RegDetails GetRegDetails(int employeeID, DateTime startDate, DateTime endDate) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// DEP_ID is not set here, only the employee and date range.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			RegDetails registrations = new RegDetails();
			dataAdapter.Fill(registrations);
			return registrations;
		}


        public RegDetails GetEmployeeListRegDetails(IEnumerator employeeEnum, DateTime startDate, DateTime endDate)
        {
            RegDetails registrations = new RegDetails();
            StringBuilder sb = new StringBuilder();
            // Reset first so the walk starts at the beginning even if the caller has already
            // advanced the enumerator; an enumerator that cannot reset throws
            // NotSupportedException here.
            employeeEnum.Reset();
            while (employeeEnum.MoveNext())
            {
                DataRow dr = (DataRow)employeeEnum.Current;
                // An employee is included when the option shows former employees or the row is not
                // a former employee.
                if (Configuration.Options.ShowFormerEmployees ||
                    !Employees.IsFormerEmployee(dr))
                {
                    int employeeID = (int)dr["EMPLOYEE_ID"];

                    // Builds a list separated by comma and space. Example: qualifying IDs 12, 15
                    // and 20 give "12", then "12, 15", then "12, 15, 20".
                    if (sb.Length > 0)
                    {
                        sb.AppendFormat(", {0}", employeeID);
                    }
                    else
                    {
                        sb.Append(employeeID);
                    }
                }
            }

            // ensure there is an employee
            if (sb != null && sb.Length > 0)
            {
                // Skipped when no employee qualified, so an empty enumerator or an all-former list
                // returns an empty table without a database call.
                dataAdapter.SelectCommand = getMultipleEmplSelectCommand(conn);
                dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
                // The dates are set before FillByIDList so they are already on the command it
                // runs; the ID parameter is left to FillByIDList.
                dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
                // All fetched rows land in the one registrations table.
                DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, sb.ToString(), registrations);
            }
            return registrations;
        }


        public RegDetails GetDepRegDetails(int departmentID, DateTime startDate, DateTime endDate) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Department filter; EMPLOYEE_ID stays unset on the shared select command.
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			RegDetails registrations = new RegDetails();
			dataAdapter.Fill(registrations);
			return registrations;
		}

        public void UpdateRegDetails(RegDetails regdetails)
        {
            UpdateRegDetails(regdetails, null);
        }

		public void UpdateRegDetails(RegDetails regdetails, SqlTransaction trans) 
		{
			// With a transaction, every enlisted command must use its connection; without one, the
			// instance connection is used and Transaction is cleared to null.
			SqlConnection xconn = (trans == null)? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(xconn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(xconn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(xconn, trans);
            // Insert, update and delete commands are all bound before this, so added, modified and
            // deleted rows each have a matching procedure.
            DataHelper.UpdateSafely(dataAdapter, regdetails);
		}


		public void DeleteRegDetails(int reg_detail_id)
		{
			// The null transaction removes any transaction an earlier UpdateRegDetails left on the
			// cached delete command.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[REG_DETAIL_ID_PARAM].Value = reg_detail_id;
			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally 
			{
				// Closed in finally so a failing procedure does not leave the shared connection
				// open.
				conn.Close();
			}
		}
    }
}
