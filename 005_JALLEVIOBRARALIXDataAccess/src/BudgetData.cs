/*
 * Reads, inserts and deletes budget rows for a department over a date range through stored
 * procedures. It uses one shared SqlDataAdapter and commands that are built on first use, cached
 * in fields, and rebound to a connection and transaction on each call. There are two read paths:
 * GetBudget, and GetBudgetUnderDepSum, which adds a bit parameter that says whether to include the
 * department itself. In reads and deletes, a type ID of -1 means no type filter, and the overloads
 * without a type pass -1. Inserts and deletes that take a transaction run on the transaction's
 * connection and never open a connection themselves. No update command is built.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class BudgetData
	{
		
		/// <summary>
		/// BUDGET_ID is the insert procedure's output key; the other names are inputs shared across
		/// the select, sum, insert and delete commands.
		/// </summary>
		public const string BUDGET_ID_PARAM = "@BUDGET_ID" ;
		
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string INCLUDE_THIS_DEP_PARAM = "@INCLUDE_THIS_DEP";
		public const string DATE_PARAM = "@DATE" ;
		public const string TYPE_ID_PARAM = "@TYPE_ID" ;
		public const string VALUE_PARAM = "@VALUE" ;
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string CURRENCY_NAME_PARAM = "@CURRENCY_NAME";

		SqlCommand selectCommand;
		SqlCommand selectCommandUnderDepSum;
		SqlCommand insertCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		/// <summary>
		/// Used only by the reads and by SaveNewBudget with a null transaction; Fill and the
		/// adapter's Update open and close it themselves.
		/// </summary>
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public BudgetData() 
		{
			dataAdapter = new SqlDataAdapter();
			dataAdapter.TableMappings.Add("Table", "BUDGET");
			
		}
		/// <summary>
		/// Built once and cached; no parameter has a source column because GetBudget sets every
		/// value by hand.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetBudget]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4);	
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}
		/// <summary>
		/// Has the same shape as the select command plus the INCLUDE_THIS_DEP bit. It is cached in
		/// its own field because it calls a different procedure.
		/// </summary>
		private SqlCommand getSelectCommandUnderDepSum(SqlConnection conn) 
		{
			if (selectCommandUnderDepSum == null) 
			{
				selectCommandUnderDepSum = new SqlCommand("[GetBudgetUnderDepSum]");
				selectCommandUnderDepSum.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				selectCommandUnderDepSum.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommandUnderDepSum.Parameters.Add(INCLUDE_THIS_DEP_PARAM, SqlDbType.Bit, 1);
				selectCommandUnderDepSum.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommandUnderDepSum.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommandUnderDepSum.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4);	
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommandUnderDepSum);
			}
			selectCommandUnderDepSum.Connection = conn;
			return selectCommandUnderDepSum;
		}

		/// <summary>
		/// Create Insert Comand
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertBudget]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				insertCommand.Parameters.Add(BUDGET_ID_PARAM,SqlDbType.Int,4,"BUDGET_ID").Direction= ParameterDirection.Output;
				insertCommand.Parameters.Add(DEP_ID_PARAM,SqlDbType.Int,4,"DEP_ID");
				insertCommand.Parameters.Add(DATE_PARAM,SqlDbType.DateTime,8,"DATE");
				insertCommand.Parameters.Add(TYPE_ID_PARAM,SqlDbType.Int,4,"TYPE_ID");
				insertCommand.Parameters.Add(VALUE_PARAM,SqlDbType.Decimal,9,"VALUE");
				// Source columns let the adapter fill these values from each added row in
				// SaveNewBudget; the InsertBudget overloads assign the same parameters by hand
				// instead.
				insertCommand.Parameters.Add(CURRENCY_NAME_PARAM, SqlDbType.NChar, 3, "CURRENCY_NAME");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		/// <summary>
		/// Create Delete Command
		/// </summary>
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) 
		{
			
			// Deletes by department, date range and optional type rather than by key, so one call
			// can remove many rows. The parameters have no source columns because only
			// DeleteBudget runs this command, setting values by hand.
			if (deleteCommand == null) 
			{
				deleteCommand = new SqlCommand("[DeleteBudget]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				deleteCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				deleteCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				deleteCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
				deleteCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		
		
		public Budget GetBudget(int depID, DateTime startDate, DateTime endDate) 
		{
			return GetBudget(depID, startDate, endDate, -1);
		}
		/// <summary>
		/// A typeID of -1 skips the TYPE_ID assignment and leaves the parameter as the getter
		/// returns it; any other value, such as 3, is sent as the filter. Fill opens the closed
		/// instance connection for the read and closes it again.
		/// </summary>
		public Budget GetBudget(int depID, DateTime startDate, DateTime endDate, int typeID) 
		{
			
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = depID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			if (typeID != -1)
			{
				dataAdapter.SelectCommand.Parameters[TYPE_ID_PARAM].Value = typeID;
			}
			Budget data = new Budget();
			dataAdapter.Fill(data);
			return data;
		}
		public Budget GetBudgetUnderDepSum(int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate) 
		{
			return GetBudgetUnderDepSum(depID, includeThisDepartment, startDate, endDate, -1);
		}
		/// <summary>
		/// Follows the same flow as GetBudget, with includeThisDepartment sent as the bit parameter
		/// and the -1 sentinel again leaving TYPE_ID unset.
		/// </summary>
		public Budget GetBudgetUnderDepSum(int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate, int typeID) 
		{
			
			dataAdapter.SelectCommand = getSelectCommandUnderDepSum(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = depID;
			dataAdapter.SelectCommand.Parameters[INCLUDE_THIS_DEP_PARAM].Value = includeThisDepartment;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			if (typeID != -1)
			{
				dataAdapter.SelectCommand.Parameters[TYPE_ID_PARAM].Value = typeID;
			}
			Budget data = new Budget();
			dataAdapter.Fill(data);
			return data;
		}

		/// <summary>
		/// trans must not be null, because its Connection is read directly. The command runs on
		/// that connection without opening it, so the caller's connection must already be open.
		/// Column values are copied as they stand, so a DBNull in the row is sent as NULL.
		/// </summary>
		public void InsertBudget(DataRow budgetRow, SqlTransaction trans)
		{
			SqlConnection conn = trans.Connection;
			SqlCommand insertCommand = getInsertCommand(conn, trans);
			insertCommand.Parameters[DEP_ID_PARAM].Value=budgetRow["DEP_ID"];
			insertCommand.Parameters[DATE_PARAM].Value=budgetRow["DATE"];
			insertCommand.Parameters[TYPE_ID_PARAM].Value=budgetRow["TYPE_ID"];
			insertCommand.Parameters[VALUE_PARAM].Value=budgetRow["VALUE"];
			insertCommand.Parameters[CURRENCY_NAME_PARAM].Value=budgetRow["CURRENCY_NAME"];
			insertCommand.ExecuteNonQuery();		
		}
		public void InsertBudget(int departmentID, DateTime date, int typeID, decimal value, string currency, SqlTransaction trans)
		{
			SqlConnection conn = trans.Connection;
			SqlCommand insertCommand = getInsertCommand(conn, trans);
			insertCommand.Parameters[DEP_ID_PARAM].Value=departmentID;
			insertCommand.Parameters[DATE_PARAM].Value=date;
			insertCommand.Parameters[TYPE_ID_PARAM].Value=typeID;
			insertCommand.Parameters[VALUE_PARAM].Value=value;
			// A null currency becomes DBNull.Value so the procedure receives SQL NULL; the cast to
			// object gives both branches of the conditional one type.
			insertCommand.Parameters[CURRENCY_NAME_PARAM].Value = currency==null?(object)DBNull.Value:currency;
			insertCommand.ExecuteNonQuery();		
		}

		/// <summary>
		/// Only an insert command is attached, so the budget is expected to hold only added rows.
		/// With a null transaction, the adapter opens and closes the instance connection around the
		/// update.
		/// </summary>
		public void SaveNewBudget(Budget budget, SqlTransaction trans)
		{
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.Update(budget);
		}
		public void DeleteBudget(object departmentID, DateTime startDate, DateTime endDate, SqlTransaction trans) 
		{
			DeleteBudget(departmentID, startDate, endDate, -1, trans);
		}
		/// <summary>
		/// departmentID is typed object, so callers can pass an int or DBNull.Value. Like the
		/// inserts, this needs a non-null transaction on an open connection.
		/// </summary>
		public void DeleteBudget(object departmentID, DateTime startDate, DateTime endDate, int typeID, SqlTransaction trans) 
		{
			
			SqlConnection conn = trans.Connection;
			SqlCommand deleteCommand = getDeleteCommand(conn, trans);
			deleteCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			deleteCommand.Parameters[START_DATE_PARAM].Value = startDate;
			deleteCommand.Parameters[END_DATE_PARAM].Value = endDate;
			if (typeID != -1)
			{
				deleteCommand.Parameters[TYPE_ID_PARAM].Value = typeID;
			}
			deleteCommand.ExecuteNonQuery();
		}

	}
}
