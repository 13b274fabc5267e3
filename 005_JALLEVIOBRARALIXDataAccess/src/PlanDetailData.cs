/*
 * Reads and writes plan detail rows through stored procedures. One SqlDataAdapter is shared with
 * commands created on first use, cached in fields and rebound to a connection (and, for writes, a
 * transaction) on each call. Three read paths fill a fresh PlanDetails: by employee, by
 * department, or by a set of employees whose IDs are joined into one comma-separated string for a
 * separate multi-employee procedure. UpdatePlanDetails attaches the insert, update and delete
 * commands and passes the adapter to DataHelper.UpdateSafely, and DeletePlanDetails removes one
 * row by key. Each call rewires this shared state, so calls on one instance must not overlap.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class PlanDetailData
	{
		// Parameters used with InsertPlanDetails and UpdatePlanDetails
		public const string PLAN_DETAIL_ID_PARAM = "@PLAN_DETAIL_ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
        public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string PLAN_DATE_PARAM = "@PLAN_DATE";
		public const string PLANNED_PARAM = "@PLANNED";
		public const string NOTE_PARAM = "@NOTE";

		private SqlCommand selectCommand;
        private SqlCommand selectMultipleCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;

        /// <summary>
        /// Instance connection for reads and for writes made without a transaction. Fill opens and
        /// closes it when it is closed; DeletePlanDetails opens it explicitly.
        /// </summary>
        private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

		public PlanDetailData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table "Table" to PLAN_DETAILS, so filled rows land
			// in that table of the target set.
			dataAdapter.TableMappings.Add("Table", "PLAN_DETAILS");
		}

		/// <summary>
		/// One select procedure serves both the employee read and the department read. Each caller
		/// assigns only the filter it needs plus the date range.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetPlanDetails]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;

			return selectCommand;
		}

        /// <summary>
        /// Separate cached command for the list read. It is created and cleaned independently of
        /// selectCommand, so the two never share parameter state.
        /// </summary>
        private SqlCommand getMultipleEmplSelectCommand(SqlConnection conn)
        {
            if (selectMultipleCommand == null)
            {
                selectMultipleCommand = new SqlCommand("[GetPlanDetailsMultipleEmpl]");
                selectMultipleCommand.CommandType = CommandType.StoredProcedure;
                // The joined employee ID list goes in a single NVarChar parameter sized 4000. A
                // longer string is truncated to that size when sent.
                selectMultipleCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
                selectMultipleCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
                selectMultipleCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
            }
            else
            {
                // clean params
                DataAccessHelper.CleanCommandParameters(selectMultipleCommand);
            }
            selectMultipleCommand.Connection = conn;

            return selectMultipleCommand;
        }

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertPlanDetails]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// Output parameter bound to PLAN_DETAIL_ID: after each inserted row, the adapter
				// writes the returned key back into the row, so later updates and deletes of that
				// row use the stored key.
				SqlParameter plan_detail_idParam = insertCommand.Parameters.Add(PLAN_DETAIL_ID_PARAM, SqlDbType.Int, 4, "PLAN_DETAIL_ID");
				plan_detail_idParam.Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommand.Parameters.Add(PLAN_DATE_PARAM, SqlDbType.DateTime, 8, "PLAN_DATE");
				insertCommand.Parameters.Add(PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 50, "NOTE");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			// A null trans runs outside any transaction. Otherwise conn must be the transaction's
			// connection, as UpdatePlanDetails passes it.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdatePlanDetails]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				SqlParameter plan_detail_idParam = updateCommand.Parameters.Add(PLAN_DETAIL_ID_PARAM, SqlDbType.Int, 4, "PLAN_DETAIL_ID");
				// Uses the row's original key, so an in-memory change to PLAN_DETAIL_ID does not
				// redirect the update to another stored row.
				plan_detail_idParam.SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				updateCommand.Parameters.Add(PLAN_DATE_PARAM, SqlDbType.DateTime, 8, "PLAN_DATE");
				updateCommand.Parameters.Add(PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 50, "NOTE");
			}
			else
			{
				// clean params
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
				deleteCommand = new SqlCommand("[DeletePlanDetails]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(PLAN_DETAIL_ID_PARAM, SqlDbType.Int, 4, "PLAN_DETAIL_ID");
			}
			else
			{
				// clean params
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public PlanDetails GetPlanDetails(int employeeID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Of the two filter keys only @EMPLOYEE_ID is assigned here; this call gives @DEP_ID
			// no value.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			PlanDetails plandetails = new PlanDetails();
			dataAdapter.Fill(plandetails);
			return plandetails;
		}

		public PlanDetails GetDepPlanDetails(int departmentID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Assigns @DEP_ID and gives @EMPLOYEE_ID no value, the mirror of GetPlanDetails.
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			PlanDetails plandetails = new PlanDetails();
			dataAdapter.Fill(plandetails);
			return plandetails;
		}

		/// <summary>
		/// Collects employee IDs from the DataRow items of employeeEnum, skipping former employees
		/// unless the ShowFormerEmployees option is on. It then fetches plan details for all of
		/// them between startDate and endDate in one query. With no eligible employee, it returns
		/// an empty PlanDetails without touching the database.
		/// </summary>
		public PlanDetails GetEmployeeListPlanDetails(System.Collections.IEnumerator employeeEnum, DateTime startDate, DateTime endDate)
		{
            PlanDetails plandetails = new PlanDetails();
            StringBuilder employeeIDListBuilder = new StringBuilder();
            // Rewinds first so rows the caller has already read are included. The caller's
            // position in the enumerator is lost afterwards.
            employeeEnum.Reset();
            while (employeeEnum.MoveNext())
            {
                // Each item must be a DataRow; any other type throws InvalidCastException here.
                DataRow row = (DataRow)employeeEnum.Current;
                if (Configuration.Options.ShowFormerEmployees
                    || !Employees.IsFormerEmployee(row))
                {
                    // EMPLOYEE_ID must hold an int for this unboxing cast; a DBNull value throws.
                    int employeeID = (int)row["EMPLOYEE_ID"];

                    // The separator goes before every ID but the first. For example, IDs 12, 7 and
                    // 30 build "12", then "12, 7", then "12, 7, 30".
                    if (employeeIDListBuilder.Length > 0)
                    {
                        employeeIDListBuilder.AppendFormat(", {0}", employeeID);
                    }
                    else
                    {
                        employeeIDListBuilder.Append(employeeID);
                    }
                }
            }
            // An empty builder means no eligible employee, so no query runs and the empty set is
            // returned.
            if (employeeIDListBuilder.Length > 0)
            {
                dataAdapter.SelectCommand = getMultipleEmplSelectCommand(conn);
                dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
                dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
                // The list is passed with its parameter name rather than assigned here, leaving to
                // DataAccessHelper.FillByIDList how @EMPLOYEE_IDS is set and plandetails is
                // filled.
                DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDListBuilder.ToString(), plandetails);
            }
			return plandetails;
		}

		public void UpdatePlanDetails(PlanDetails plandetails)
		{
			UpdatePlanDetails(plandetails, null);
		}

		public void UpdatePlanDetails(PlanDetails plandetails, SqlTransaction trans)
		{
			// With a transaction, the change commands use its connection so every write of this
			// batch joins that transaction; without one they use the instance connection.
			SqlConnection theConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(theConn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(theConn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(theConn, trans);
			DataHelper.UpdateSafely(dataAdapter, plandetails);
		}

		public void DeletePlanDetails(int plan_detail_id)
		{
			// Uses the cached delete command with a null transaction, so this delete stands alone.
			SqlCommand command = getDeleteCommand(conn, null);
			command.Parameters[PLAN_DETAIL_ID_PARAM].Value = plan_detail_id; 

			try
			{
				// Opened here and closed in finally even if the procedure throws. If conn is
				// already open, Open throws.
				conn.Open();
				command.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
	}
}
