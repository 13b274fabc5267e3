/*
 * Loads and saves the child records of one employee through stored procedures wrapped in a shared
 * SqlDataAdapter. Each instance caches its select, insert, update and delete commands, creating
 * each on first use and reusing it afterwards, with the connection and transaction reassigned on
 * each call. GetEmployeeChildren fills a new EmployeeChildren for an employee ID.
 * UpdateEmployeeChildren pushes all pending row changes, and DeleteEmployeeChildren removes a
 * single row by ID without using the adapter.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Summary description for EmployeeChildrenData.
	/// </summary>
	public class EmployeeChildrenData
	{
		// parameter constants
		public const string ID_PARAM = "@ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string NAME_PARAM = "@NAME";
		public const string BIRTH_DATE_PARAM = "@BIRTH_DATE";
		public const string GENDER_PARAM = "@GENDER";
		public const string SPECIAL_CONDITION_PARAM = "@SPECIAL_CONDITION";

		// DB related members
		SqlCommand selectCommand = null;
		SqlCommand insertCommand = null;
		SqlCommand updateCommand = null;
		SqlCommand deleteCommand = null;
		SqlDataAdapter dataAdapter = null;
		/// <summary>
		/// Calls without a transaction share this single connection.
		/// </summary>
		SqlConnection conn = 
			new SqlConnection (Configuration.ConnectionString);

		// constructor
		public EmployeeChildrenData()
		{
			dataAdapter = new SqlDataAdapter();
			// This mapping makes rows from the procedure's first result set land in the
			// EMPLOYEE_CHILDREN table instead of a table named "Table".
			dataAdapter.TableMappings.Add("Table", "EMPLOYEE_CHILDREN");
		}
	
		private SqlCommand getSelectCommand (SqlConnection conn) 
		{
			// build the command object if not already built
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand ("[GetEmployeeChildren]");

				selectCommand.CommandType = CommandType.StoredProcedure;
				// The employee ID is the only filter the select procedure takes. Its value is
				// written by GetEmployeeChildren after this method returns.
				selectCommand.Parameters.Add (EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getInsertCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand ("[InsertEmployeeChildren]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// This is an output parameter, so the adapter writes the ID produced by the insert
				// procedure back into the row's ID column.
				insertCommand.Parameters.Add (ID_PARAM, 
					SqlDbType.Int, 4, "ID").Direction = 
					ParameterDirection.Output;
				insertCommand.Parameters.Add (EMPLOYEE_ID_PARAM, 
					SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add (NAME_PARAM, 
					SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add (BIRTH_DATE_PARAM, 
					SqlDbType.DateTime, 8, "BIRTH_DATE");
				// GENDER is sent as a TinyInt, so row values must fit a single byte, from 0 to
				// 255.
				insertCommand.Parameters.Add (GENDER_PARAM, 
					SqlDbType.TinyInt, 1, "GENDER");
				// SPECIAL_CONDITION is sent as a one-character fixed-width value.
				insertCommand.Parameters.Add (SPECIAL_CONDITION_PARAM, 
					SqlDbType.Char, 1, "SPECIAL_CONDITION");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
				updateCommand = new SqlCommand ("[UpdateEmployeeChildren]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original row version supplies the key, so the update still targets the
				// stored row after ID is changed locally.
				updateCommand.Parameters.Add (ID_PARAM, 
					SqlDbType.Int, 4, "ID").SourceVersion = 
					DataRowVersion.Original;
				updateCommand.Parameters.Add (EMPLOYEE_ID_PARAM, 
					SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add (NAME_PARAM, 
					SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add (BIRTH_DATE_PARAM, 
					SqlDbType.DateTime, 8, "BIRTH_DATE");
				updateCommand.Parameters.Add (GENDER_PARAM, 
					SqlDbType.TinyInt, 1, "GENDER");
				updateCommand.Parameters.Add (SPECIAL_CONDITION_PARAM, 
					SqlDbType.Char, 1, "SPECIAL_CONDITION");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			// Passing a null trans detaches the command from any earlier transaction.
			updateCommand.Transaction = trans;

			return updateCommand;
		}

		private SqlCommand getDeleteCommand (SqlConnection conn, 
			SqlTransaction trans) 
		{
			if (deleteCommand == null) 
			{
				deleteCommand = new SqlCommand ("[DeleteEmployeeChildren]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add (ID_PARAM, SqlDbType.Int, 4, "ID");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		#region methods
		public EmployeeChildren GetEmployeeChildren (int employeeID) 
		{
			// get the command object
			dataAdapter.SelectCommand = getSelectCommand (conn);

			// turn the criteria into parameters for the command
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value 
				= employeeID;

			// populate the ds
			EmployeeChildren employeechildren = new EmployeeChildren();
			// If the connection is closed, Fill opens it for the read and closes it again.
			dataAdapter.Fill(employeechildren);

			// return the table
			return employeechildren;
		}

		public void UpdateEmployeeChildren (EmployeeChildren employeechildren)
		{
			UpdateEmployeeChildren (employeechildren, null);
		}

		public void UpdateEmployeeChildren (EmployeeChildren employeechildren, 
			SqlTransaction trans)
		{
			// get the command objects
			SqlConnection sqlConn = 
				(trans == null ? conn : trans.Connection);
			// All three commands take the transaction's connection when one is given, so the
			// caller's transaction covers every change made here.
			dataAdapter.InsertCommand = 
				getInsertCommand (sqlConn, trans);
			dataAdapter.UpdateCommand = 
				getUpdateCommand (sqlConn, trans);
			dataAdapter.DeleteCommand = 
				getDeleteCommand (sqlConn, trans);

			// Update runs here directly on the adapter, so inserted, modified and deleted rows are
			// sent in the adapter's own row order rather than grouped by kind of change.
			dataAdapter.Update(employeechildren);
		}

		/// <summary>
		/// Delete an element from the EmployeeChildren table
		/// </summary>
		/// 
		public void DeleteEmployeeChildren (int id)
		{
			SqlCommand cmd = 
				getDeleteCommand (conn, null);
			// This fills the same cached delete command that the adapter uses, so the transaction
			// is reset to none before it runs.
			cmd.Parameters[ID_PARAM].Value = id;

			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			} 
			finally 
			{
				// The connection closes whether or not the delete succeeds.
				conn.Close();
			}
		}
		#endregion
	}
}
