/*
 * Reads, inserts and deletes budget/real sale rows for departments through stored procedures. The
 * instance holds one SqlDataAdapter and one SqlCommand per procedure, each built lazily. Read
 * methods put a cached command on the adapter as its SelectCommand, set its parameters and fill a
 * new BudgetRealSale. Writes either run the insert or delete command directly on the caller's
 * transaction, or let the adapter push added rows through the insert command. Each getter builds
 * its command once and later returns the same object bound to the given connection, so calls on
 * one instance share command and adapter state and should not overlap.
 */
using JALLEVIO.BRARALIX.Common.Data;
using System;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Data access class for BudgetRealSale table
	/// </summary>
	public class BudgetRealSaleData
	{
		public const string ID_PARAM = "@ID";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string INCLUDE_THIS_DEP_PARAM= "@INCLUDE_THIS_DEP";
		public const string DATE_PARAM = "@DATE";
		public const string VALUE_PARAM = "@VALUE";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string CURRENCY_NAME_PARAM = "@CURRENCY_NAME";

		private SqlCommand selectCommand;
		private SqlCommand selectCommandUnderDepSum;
		private SqlCommand insertCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// This connection is used by the reads and by SaveNewBudgetRealSale when no transaction is
		/// given; nothing here opens it, so the adapter opens and closes it around Fill and Update.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public BudgetRealSaleData()
		{
			dataAdapter = new SqlDataAdapter();
			// The adapter names the first result set "Table"; this mapping makes Fill and Update
			// work on the BUDGET_REAL_SALE table instead.
			dataAdapter.TableMappings.Add("Table", "BUDGET_REAL_SALE");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetBudgetRealSale]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// These parameters have no source column, so they only get values set by hand in
				// GetBudgetRealSale.
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			}
			else // This way we can reuse SqlCommands
			{
				// A cached command keeps its parameter list and goes through
				// DataAccessHelper.CleanCommandParameters before the new connection is attached.
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getSelectCommandUnderDepSum(SqlConnection conn)
		{
			if (selectCommandUnderDepSum == null)
			{
				selectCommandUnderDepSum = new SqlCommand("[GetBudgetRealSaleUnderDepSum]");
				selectCommandUnderDepSum.CommandType = CommandType.StoredProcedure;
				selectCommandUnderDepSum.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				// This command carries includeThisDepartment as a bit, next to the same department
				// and date range that the plain select uses.
				selectCommandUnderDepSum.Parameters.Add(INCLUDE_THIS_DEP_PARAM, SqlDbType.Bit, 1);
				selectCommandUnderDepSum.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommandUnderDepSum.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(selectCommandUnderDepSum);
			}
			selectCommandUnderDepSum.Connection = conn;
			return selectCommandUnderDepSum;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertBudgetRealSale]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// ID is an output parameter bound to the ID column, so when the adapter runs this
				// command for an added row, the value the procedure returns is written back into
				// that row; the direct InsertBudgetRealSale overloads do not read it.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommand.Parameters.Add(DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
				insertCommand.Parameters.Add(VALUE_PARAM, SqlDbType.Decimal, 9, "VALUE");
				insertCommand.Parameters.Add(CURRENCY_NAME_PARAM, SqlDbType.NChar, 3, "CURRENCY_NAME");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteBudgetRealSale]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// No source columns are bound here, so this command only runs with explicit values
				// from DeleteBudgetRealSale, and it deletes by department and date range rather
				// than by ID.
				deleteCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				deleteCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				deleteCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		/// <summary>
		/// This method gets the budgetRealSale of one department between
		/// the dates specified.
		/// </summary>
		public BudgetRealSale GetBudgetRealSale(int depID, DateTime startDate, DateTime endDate)
		{
			// This rebinds the shared adapter to the single-department select, since a previous
			// call may have left the under-department command there.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = depID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			// A new container is created on each call, so rows from earlier reads are never mixed
			// in.
			BudgetRealSale budgetRealSale = new BudgetRealSale();
			dataAdapter.Fill(budgetRealSale);
			return budgetRealSale;
		}

		/// <summary>
		/// This method gets the unit budgetRealSale of all the
		/// departments under the one requested. It can also
		/// include the departments own data in the sum.
		/// </summary>
		public BudgetRealSale GetBudgetRealSaleUnderDepSum(
			int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate)
		{
			// The shared adapter is switched to the summing procedure; all four parameters are set
			// on every call.
			dataAdapter.SelectCommand = getSelectCommandUnderDepSum(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = depID;
			dataAdapter.SelectCommand.Parameters[INCLUDE_THIS_DEP_PARAM].Value = includeThisDepartment;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			BudgetRealSale budgetRealSale = new BudgetRealSale();
			dataAdapter.Fill(budgetRealSale);
			return budgetRealSale;
		}

		public void InsertBudgetRealSale(
			DataRow budgetRealSaleRow, SqlTransaction trans)
		{
			// trans must not be null, because its connection, already open for the transaction, is
			// the one the command runs on, and nothing here opens or closes it.
			SqlConnection conn = trans.Connection;
			SqlCommand cmd = getInsertCommand(conn, trans);
			// Values are copied straight from the row, so a null column arrives as DBNull.Value;
			// the row's ID column is not read.
			cmd.Parameters[DEP_ID_PARAM].Value = budgetRealSaleRow["DEP_ID"];
			cmd.Parameters[DATE_PARAM].Value = budgetRealSaleRow["DATE"];
			cmd.Parameters[VALUE_PARAM].Value = budgetRealSaleRow["VALUE"];
			cmd.Parameters[CURRENCY_NAME_PARAM].Value = budgetRealSaleRow["CURRENCY_NAME"];
            cmd.ExecuteNonQuery();                      
        }

		public void InsertBudgetRealSale(
			int departmentID, DateTime date, decimal value,
			string currency, SqlTransaction trans)
		{
			SqlConnection conn = trans.Connection;
			SqlCommand cmd = getInsertCommand(conn, trans);
			cmd.Parameters[DEP_ID_PARAM].Value = departmentID;
			cmd.Parameters[DATE_PARAM].Value = date;
			cmd.Parameters[VALUE_PARAM].Value = value;
			// A null currency is sent as DBNull.Value, because a parameter whose Value is null
			// counts as not supplied.
			cmd.Parameters[CURRENCY_NAME_PARAM].Value = 
				currency == null ? (object)DBNull.Value : (object)currency;
			cmd.ExecuteNonQuery();
		}


		/// <summary>
		/// This method saves a new budgetRealSale and is transaction safe.
		/// </summary>
		public void SaveNewBudgetRealSale(
			BudgetRealSale budgetRealSale, SqlTransaction trans)
		{
			// With no transaction, the adapter runs on this.conn and opens it for the call; with
			// one, it runs on the transaction's connection and inside it.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			// Only InsertCommand is ever set on this adapter, so the data set should hold only
			// added rows; a modified or deleted row would leave the adapter with no command to
			// run.
			dataAdapter.Update(budgetRealSale);
		}

		/// <summary>
		/// Method that deletes budgetRealSale for a Department for the dates given.
		/// </summary>
		public void DeleteBudgetRealSale(object departmentID,
			DateTime startDate, DateTime endDate, SqlTransaction trans)
		{
			SqlConnection conn = trans.Connection;
			SqlCommand cmd = getDeleteCommand(conn, trans);
			// departmentID is typed as object, so the caller may pass an int or DBNull.Value
			// unchanged.
			cmd.Parameters[DEP_ID_PARAM].Value = departmentID;
			cmd.Parameters[START_DATE_PARAM].Value = startDate;
			cmd.Parameters[END_DATE_PARAM].Value = endDate;
			cmd.ExecuteNonQuery();
		}
	}
}
