/*
 * Reads and writes precalculated time-bank rows, keyed by employee and date, through stored
 * procedures. It also has single calls that fetch the current time-bank period, update many days
 * from strings, and delete by an employee string or a period string. Commands are built lazily,
 * cached in fields and cleaned by DataAccessHelper on reuse. They are then bound either to the
 * instance connection or to the connection of a caller's transaction. The shared SqlDataAdapter
 * serves Fill for reads and, through DataHelper.UpdateSafely, the per-row insert, update and
 * delete. Methods given a transaction leave opening and closing to its owner; the others open and
 * close the instance connection themselves.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class TimeBankData
	{
		public const string EMPLOYEE_ID_PARAM="@EMPLOYEE_ID";
		public const string DATE_PARAM="@DATE";
		public const string START_DATE_PARAM="@START_DATE";
		public const string END_DATE_PARAM="@END_DATE";
		public const string MINUTES_PARAM="@MINUTES";
		public const string MORE_TIME_MIN_PARAM="@MORE_TIME_MIN";
		public const string EMPLOYEE_ID_STRING_PARAM="@EMPLOYEE_ID_STRING";
		public const string PERIOD_STRING_PARAM="@PERIOD_STRING";
		/// <summary>
		/// Used whenever no transaction is passed in. Methods without a transaction open it and
		/// close it in a finally block, so it is closed again between calls.
		/// </summary>
		SqlConnection conn=new SqlConnection(Configuration.ConnectionString);
		SqlCommand selectCommand;
		SqlCommand selectTBPeriodCommand;
		SqlCommand  insertCommand;
		SqlCommand  updateCommand;
		SqlCommand  updateMultipleCommand;
		SqlCommand  deleteCommand;
		SqlCommand  deleteMultipleEmployeesCommand;
		SqlCommand  deleteMultiplePeriodsCommand;
		SqlDataAdapter dataAdapter;
		
		public TimeBankData()
		{
			dataAdapter = new SqlDataAdapter();
			// Sends the adapter's default result table into the dataset's TIMEBANK_PRECALC table
			// when Fill runs.
			dataAdapter.TableMappings.Add("Table","TIMEBANK_PRECALC");
		}
		private SqlCommand getTBPeriodSelectCommand(SqlConnection conn)
		{
			if (selectTBPeriodCommand==null)
			{
				selectTBPeriodCommand = new SqlCommand("[GetTimeBankPeriod]");
				selectTBPeriodCommand.CommandType=CommandType.StoredProcedure;
				// Both parameters are outputs and the command has no inputs, so the procedure
				// alone decides the period it reports.
				selectTBPeriodCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8).Direction=ParameterDirection.Output;
				selectTBPeriodCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8).Direction=ParameterDirection.Output;
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectTBPeriodCommand);
			}
			selectTBPeriodCommand.Connection=conn;
			return selectTBPeriodCommand;
		}
      
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand==null)
			{
				selectCommand = new SqlCommand("[GetTimeBank]");
				selectCommand.CommandType=CommandType.StoredProcedure;
				// None of these parameters has a source column. GetTimeBank() sets none of them,
				// GetTimeBank(int) sets only the employee id, and the three-argument overload sets
				// all three.
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4);
				selectCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8);
				selectCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection=conn;
			return selectCommand;
		}
		private SqlCommand getInsertCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (insertCommand==null)
			{
				insertCommand = new SqlCommand("[InsertTimeBank]");
				insertCommand.CommandType=CommandType.StoredProcedure;
				// All four values are read from the row's columns, and no parameter is an output,
				// so nothing is written back into the row after an insert.
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4,"EMPLOYEE_ID");
				insertCommand.Parameters.Add(DATE_PARAM,SqlDbType.DateTime,8,"DATE");
				insertCommand.Parameters.Add(MINUTES_PARAM,SqlDbType.Int,4,"MINUTES");
				insertCommand.Parameters.Add(MORE_TIME_MIN_PARAM,SqlDbType.Int,4,"MORE_TIME_MIN");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection=conn;
			insertCommand.Transaction=trans;
			return insertCommand;
			}
		private SqlCommand getUpdateCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (updateCommand==null)
			{
				updateCommand = new SqlCommand("[UpdateTimeBank]");
				updateCommand.CommandType=CommandType.StoredProcedure;
				// Unlike the other row commands shown, EMPLOYEE_ID and DATE use the current row
				// version, so the procedure receives edited values rather than the values first
				// loaded.
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4,"EMPLOYEE_ID");
				updateCommand.Parameters.Add(DATE_PARAM,SqlDbType.DateTime,8,"DATE");
				updateCommand.Parameters.Add(MINUTES_PARAM,SqlDbType.Int,4,"MINUTES");
				updateCommand.Parameters.Add(MORE_TIME_MIN_PARAM,SqlDbType.Int,4,"MORE_TIME_MIN");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection=conn;
			updateCommand.Transaction=trans;
			return updateCommand;
		}
		private SqlCommand getUpdateMultipleCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (updateMultipleCommand==null)
			{
				updateMultipleCommand = new SqlCommand("[UpdateTimeBankMultiple]");
				updateMultipleCommand.CommandType=CommandType.StoredProcedure;
				updateMultipleCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4);
				updateMultipleCommand.Parameters.Add(DATE_PARAM,SqlDbType.DateTime,8);
				// Here minutes and extra minutes are strings of up to 4000 characters, not Ints.
				// UpdateTimeBank passes the caller's strings through unchanged, so their format is
				// whatever the procedure expects.
				updateMultipleCommand.Parameters.Add(MINUTES_PARAM,SqlDbType.NVarChar,4000);
				updateMultipleCommand.Parameters.Add(MORE_TIME_MIN_PARAM,SqlDbType.NVarChar,4000);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateMultipleCommand);
			}
			updateMultipleCommand.Connection=conn;
			updateMultipleCommand.Transaction=trans;
			return updateMultipleCommand;
		}
		private SqlCommand getDeleteCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (deleteCommand==null)
			{
				deleteCommand = new SqlCommand("[DeleteTimeBank]");
				deleteCommand.CommandType=CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4,"EMPLOYEE_ID");
				// Both bounds are bound to the row's DATE column, so a delete driven by the
				// adapter covers that single day. For example, a deleted row for employee 5 sends
				// its one date as both start and end.
				deleteCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8,"DATE");
				deleteCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8,"DATE");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection=conn;
			deleteCommand.Transaction=trans;
			return deleteCommand;

		}
		private SqlCommand getDeleteMultipleEmployeesCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (deleteMultipleEmployeesCommand==null)
			{
				deleteMultipleEmployeesCommand = new SqlCommand("[DeleteTimeBankMultipleEmployees]");
				deleteMultipleEmployeesCommand.CommandType=CommandType.StoredProcedure;
				// Many employees are passed as one string of up to 4000 characters, in whatever
				// layout the caller builds.
				deleteMultipleEmployeesCommand.Parameters.Add(EMPLOYEE_ID_STRING_PARAM,SqlDbType.NVarChar,4000);
				deleteMultipleEmployeesCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8);
				deleteMultipleEmployeesCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteMultipleEmployeesCommand);
			}

			deleteMultipleEmployeesCommand.Connection=conn;
			deleteMultipleEmployeesCommand.Transaction=trans;
			return deleteMultipleEmployeesCommand;

		}
		private SqlCommand getDeleteMultiplePeriodsCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (deleteMultiplePeriodsCommand==null)
			{
				deleteMultiplePeriodsCommand = new SqlCommand("[DeleteTimeBankMultiplePeriods]");
				deleteMultiplePeriodsCommand.CommandType=CommandType.StoredProcedure;
				// The periods to delete are passed as a single string of up to 4000 characters.
				deleteMultiplePeriodsCommand.Parameters.Add(PERIOD_STRING_PARAM,SqlDbType.NVarChar,4000);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteMultiplePeriodsCommand);
			}

			deleteMultiplePeriodsCommand.Connection=conn;
			deleteMultiplePeriodsCommand.Transaction=trans;
			return deleteMultiplePeriodsCommand;

		}


		public void GetTimeBankPeriods(out DateTime startDate, out DateTime endDate)
		{

			// ExecuteNonQuery is enough here because the procedure's results arrive only through
			// the two output parameters.
			SqlCommand cmd=getTBPeriodSelectCommand(conn);
			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
				
				// The outputs are read only after ExecuteNonQuery returns. Each one goes through
				// DataHelper.ToDateTime with DateTime.MinValue as its default argument. If
				// execution throws, the exception leaves the method and neither out value is used.
				startDate		=	DataHelper.ToDateTime(cmd.Parameters[START_DATE_PARAM].Value,DateTime.MinValue);
				endDate			=	DataHelper.ToDateTime(cmd.Parameters[END_DATE_PARAM].Value,DateTime.MinValue);
			}
			finally

			{
				conn.Close();

			}

		}
		
		public TimeBank GetTimeBank()
		{
			// No parameter values are set, so all three keep whatever the cached command holds
			// after cleaning.
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			TimeBank timebank=new TimeBank();
			dataAdapter.Fill(timebank);
			return timebank;
		}
		
		public TimeBank GetTimeBank(int employeeID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			// Employee and range are set before Fill, which opens and closes the connection
			// itself.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value=employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value=startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value=endDate;
			TimeBank timebank=new TimeBank();
			dataAdapter.Fill(timebank);

			return timebank;
		}
		public TimeBank GetTimeBank(int employeeID)
		{
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			// Only the employee id is set; the date parameters keep their values from the cached
			// command.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value=employeeID;
			TimeBank timebank=new TimeBank();
			dataAdapter.Fill(timebank);
			return timebank;
		}
		public void UpdateTimeBank(TimeBank timebank)
		{
			UpdateTimeBank(timebank,null);
		}
		public void UpdateTimeBank(TimeBank timebank,SqlTransaction trans)
		{
			// A non-null transaction supplies the connection, so all three row commands run inside
			// it.
			SqlConnection conn=trans==null? this.conn : trans.Connection;
			dataAdapter.InsertCommand	=	getInsertCommand(conn,trans);
			dataAdapter.UpdateCommand	=	getUpdateCommand(conn,trans);
			dataAdapter.DeleteCommand	=	getDeleteCommand(conn,trans);
			
			// The adapter carries all three commands, so UpdateSafely receives the insert, update
			// and delete set up above for this connection and transaction.
			DataHelper.UpdateSafely(dataAdapter,timebank);
			
		
			}

		public void UpdateTimeBank(int employeeID, DateTime startDate,string values,string moreTimeValues)
		{
			// This method always uses the instance connection with no transaction, so it cannot
			// take part in a caller's transaction.
			SqlCommand cmd=getUpdateMultipleCommand(conn,null);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value=employeeID;
			cmd.Parameters[DATE_PARAM].Value=startDate;
			cmd.Parameters[MINUTES_PARAM].Value=values;
			cmd.Parameters[MORE_TIME_MIN_PARAM].Value=moreTimeValues;
			try
			{
				// Open happens inside try so that finally closes the connection even if the
				// procedure fails.
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally

			{
				conn.Close();
	
			}

		}
		public void DeleteTimeBank(int employeeID, DateTime date, SqlTransaction trans)
		{
			// A single day is handled as a range whose start and end are both that day.
			DeleteTimeBank(employeeID,date,date,trans);
		}
		public void DeleteTimeBank(int employeeID, DateTime startDate,DateTime endDate, SqlTransaction trans)
		{
			// The transaction's connection is used when there is one, so the delete joins the
			// caller's unit of work.
			SqlConnection conn=trans==null? this.conn : trans.Connection;

			SqlCommand cmd		=	getDeleteCommand(conn,trans);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value	=	employeeID;
			cmd.Parameters[START_DATE_PARAM].Value	=	startDate;
			cmd.Parameters[END_DATE_PARAM].Value	=	endDate;
			
			try
			{
				// A transaction's connection is already open and owned by the caller. Opening or
				// closing it here would throw or cut off the caller's later commands, so both
				// steps run only when trans is null.
				if (trans==null)
				{
					conn.Open();
				}
				cmd.ExecuteNonQuery();
			}
			finally

			{
				if (trans==null)
				{
					conn.Close();
				}
	
			}

		}
		public void DeleteTimeBankMultipleEmployees(string employeeIDString, DateTime startDate,DateTime endDate, SqlTransaction trans)
		{
			// The connection is chosen the same way as in DeleteTimeBank: the transaction's
			// connection if there is one, otherwise the instance connection.
			SqlConnection conn=trans==null? this.conn : trans.Connection;

			SqlCommand cmd		=	getDeleteMultipleEmployeesCommand(conn,trans);
			// The employee string goes through as given, together with the date range that limits
			// the delete.
			cmd.Parameters[EMPLOYEE_ID_STRING_PARAM].Value	=	employeeIDString;
			cmd.Parameters[START_DATE_PARAM].Value	=	startDate;
			cmd.Parameters[END_DATE_PARAM].Value	=	endDate;
			
			try
			{
				if (trans==null)
				{
					conn.Open();
				}
				cmd.ExecuteNonQuery();
			}
			finally

			{
				if (trans==null)
				{
					conn.Close();
				}
	
			}

		}
		public void DeleteTimeBankMultiplePeriods(string periodString,SqlTransaction trans)
		{
			// With no transaction, the instance connection is opened and closed below; with one,
			// its connection is used as the caller left it.
			SqlConnection conn=trans==null? this.conn : trans.Connection;

			SqlCommand cmd		=	getDeleteMultiplePeriodsCommand(conn,trans);
			// The whole period list travels as one parameter value, so a single call can delete
			// several periods.
			cmd.Parameters[PERIOD_STRING_PARAM].Value	=	periodString;
		
			try
			{
				if (trans==null)
				{
					conn.Open();
				}
				cmd.ExecuteNonQuery();
			}
			finally
			{
				if (trans==null)
				{
					conn.Close();
				}
	
			}

		}

	}
}
