/*
 * Reads, saves, backs up and restores employee time registrations in SQL Server through stored
 * procedures. Each instance keeps one SqlDataAdapter, one SqlConnection and a set of commands that
 * are built on first use and reused. The public methods put the matching command into the adapter,
 * fill in its parameter values and then call Fill, or DataHelper.UpdateSafely, or run the command
 * directly. The save and copy methods can take a caller's transaction, and when they do they run
 * on that transaction's connection instead of the instance's own. Because the adapter and commands
 * are shared, each call changes state that later calls on the same instance see.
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
	public class RegistrationData
	{
		/// <summary>
		/// Parameter names shared by the command builders and the data-access methods.
		/// Stored-procedure parameters are matched by name, so each name has to match the
		/// procedure's own parameter.
		/// </summary>
		public const string REG_ID_PARAM = "@REG_ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string CODE_PARAM = "@CODE";
		public const string TIME_PARAM = "@TIME";
		public const string REG_TIME_PARAM = "@REG_TIME";
		public const string FROM_WEB_PARAM = "@FROM_WEB";
		public const string REG_BY_PARAM = "@REG_BY";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string FROM_TIME_PARAM = "@FROM_TIME";
		public const string TO_TIME_PARAM = "@TO_TIME";

		/// <summary>
		/// Cached commands, one for each stored procedure. Each is built once per instance by its
		/// get method and reused on later calls.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand selectMultipleCommand;
		private SqlCommand selectBkpCommand;
		private SqlCommand selectMultipleBkpCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlCommand insertBKPCommand;
		private SqlCommand copyFromBKPCommand;

		/// <summary>
		/// One adapter serves every method. Its Select, Insert, Update and Delete command slots are
		/// reassigned on each call.
		/// </summary>
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Created from the configured connection string but not opened here. Fill opens and closes
		/// a closed connection by itself, while the delete and copy methods open and close it
		/// explicitly.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public RegistrationData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the first result set, which the adapter names "Table", to the REGISTRATIONS
			// table. Fill then loads the rows into that table of the set instead of adding a new
			// table called "Table".
			dataAdapter.TableMappings.Add("Table", "REGISTRATIONS");
		}

		#region Command builders

		/// <summary>
		/// The first call builds the command and its parameters. Later calls hand the cached
		/// command to DataAccessHelper.CleanCommandParameters instead. The connection is set again
		/// on every call because the caller chooses which connection to use.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetRegistrations]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			} 
			else DataAccessHelper.CleanCommandParameters(selectCommand);
			
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getMultipleEmplSelectCommand(SqlConnection conn)
		{
			if (selectMultipleCommand == null)
			{
				selectMultipleCommand = new SqlCommand("[GetRegistrationsMultipleEmpl]");
				selectMultipleCommand.CommandType = CommandType.StoredProcedure;
				
				// Unlike getSelectCommand, employees are passed as one comma-separated text of
				// IDs, up to 4000 characters, and there is no department parameter.
				selectMultipleCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
				selectMultipleCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectMultipleCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			} 
			else DataAccessHelper.CleanCommandParameters(selectMultipleCommand);
			
			selectMultipleCommand.Connection = conn;
			return selectMultipleCommand;
		}


		/// <summary>
		/// Same parameters as getSelectCommand, but it calls the backup procedure.
		/// </summary>
		private SqlCommand getSelectBkpCommand(SqlConnection conn)
		{
			if (selectBkpCommand == null)
			{
				selectBkpCommand = new SqlCommand("[GetRegistrationsBKP]");
				selectBkpCommand.CommandType = CommandType.StoredProcedure;
				
				selectBkpCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectBkpCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectBkpCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectBkpCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			} 
			else DataAccessHelper.CleanCommandParameters(selectBkpCommand);
			
			selectBkpCommand.Connection = conn;
			return selectBkpCommand;
		}

		private SqlCommand getMultipleEmplSelectBkpCommand(SqlConnection conn)
		{
			if (selectMultipleBkpCommand == null)
			{
				selectMultipleBkpCommand = new SqlCommand("[GetRegistrationsBKPMultipleEmpl]");
				selectMultipleBkpCommand.CommandType = CommandType.StoredProcedure;
				
				selectMultipleBkpCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
				selectMultipleBkpCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				selectMultipleBkpCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			} 
			else DataAccessHelper.CleanCommandParameters(selectMultipleBkpCommand);
			
			selectMultipleBkpCommand.Connection = conn;
			return selectMultipleBkpCommand;
		}


		/// <summary>
		/// The Transaction property is set on every call, including to null, so a transaction from
		/// an earlier call does not stay on the reused command.
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertRegistrations]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// The fourth argument is the source column. During an adapter update, the
				// parameter's value is read from that column of the row being saved.
				insertCommand.Parameters.Add(REG_ID_PARAM, SqlDbType.Int, 4, "REG_ID");

				// The procedure returns the new key through this output parameter. Since the
				// command's UpdatedRowSource defaults to Both, the adapter writes it back into the
				// inserted row's REG_ID.
				insertCommand.Parameters[REG_ID_PARAM].Direction = ParameterDirection.Output;

				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommand.Parameters.Add(CODE_PARAM, SqlDbType.NVarChar, 10, "CODE");
				insertCommand.Parameters.Add(TIME_PARAM, SqlDbType.DateTime, 8, "TIME");
				insertCommand.Parameters.Add(REG_TIME_PARAM, SqlDbType.DateTime, 8, "REG_TIME");
				insertCommand.Parameters.Add(FROM_WEB_PARAM, SqlDbType.Bit, 1, "FROM_WEB");
				insertCommand.Parameters.Add(REG_BY_PARAM, SqlDbType.NVarChar, 50, "REG_BY");
				
			}
			else DataAccessHelper.CleanCommandParameters(insertCommand);
						
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}
		
		private SqlCommand getInsertBKPCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertBKPCommand == null) 
			{
				// Mirrors getInsertCommand, except that no REG_BY parameter is sent.
				insertBKPCommand = new SqlCommand("[InsertRegistrationsBKP]");
				insertBKPCommand.CommandType = CommandType.StoredProcedure;

				insertBKPCommand.Parameters.Add(REG_ID_PARAM, SqlDbType.Int, 4, "REG_ID");

				insertBKPCommand.Parameters[REG_ID_PARAM].Direction = ParameterDirection.Output;

				insertBKPCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertBKPCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertBKPCommand.Parameters.Add(CODE_PARAM, SqlDbType.NVarChar, 10, "CODE");
				insertBKPCommand.Parameters.Add(TIME_PARAM, SqlDbType.DateTime, 8, "TIME");
				insertBKPCommand.Parameters.Add(REG_TIME_PARAM, SqlDbType.DateTime, 8, "REG_TIME");
				insertBKPCommand.Parameters.Add(FROM_WEB_PARAM, SqlDbType.Bit, 1, "FROM_WEB");
			}
			else DataAccessHelper.CleanCommandParameters(insertBKPCommand);
						
			insertBKPCommand.Connection = conn;
			insertBKPCommand.Transaction = trans;

			return insertBKPCommand;
		}

		/// <summary>
		/// None of these parameters has a source column. CopyRegistrationsFromBKP fills them
		/// directly and runs the command itself, without the adapter.
		/// </summary>
		private SqlCommand getCopyFromBKPCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (copyFromBKPCommand == null) 
			{
				copyFromBKPCommand = new SqlCommand("[CopyRegistrationsFromBKP]");
				copyFromBKPCommand.CommandType = CommandType.StoredProcedure;

				copyFromBKPCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				copyFromBKPCommand.Parameters.Add(FROM_TIME_PARAM, SqlDbType.DateTime, 8);
				copyFromBKPCommand.Parameters.Add(TO_TIME_PARAM, SqlDbType.DateTime, 8);
			}
			else DataAccessHelper.CleanCommandParameters(copyFromBKPCommand);
						
			copyFromBKPCommand.Connection = conn;
			copyFromBKPCommand.Transaction = trans;

			return copyFromBKPCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateRegistrations]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				updateCommand.Parameters.Add(REG_ID_PARAM, SqlDbType.Int, 4, "REG_ID");
				
				// The row is found by the key it had when it was loaded, even if REG_ID was
				// changed in memory since then.
				updateCommand.Parameters[REG_ID_PARAM].SourceVersion = DataRowVersion.Original;

				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				updateCommand.Parameters.Add(CODE_PARAM, SqlDbType.NVarChar, 10, "CODE");
				updateCommand.Parameters.Add(TIME_PARAM, SqlDbType.DateTime, 8, "TIME");
				updateCommand.Parameters.Add(REG_TIME_PARAM, SqlDbType.DateTime, 8, "REG_TIME");
				updateCommand.Parameters.Add(FROM_WEB_PARAM, SqlDbType.Bit, 1, "FROM_WEB");
				updateCommand.Parameters.Add(REG_BY_PARAM, SqlDbType.NVarChar, 50, "REG_BY");
			}
			else DataAccessHelper.CleanCommandParameters(updateCommand);
						
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}
		
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteRegistrations]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				// Only REG_ID is bound to a row column. The adapter does not fill the other three
				// from rows; the DeleteRegistrations overloads set values directly.
				deleteCommand.Parameters.Add(REG_ID_PARAM, SqlDbType.Int, 4, "REG_ID");
				deleteCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				deleteCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8);
				deleteCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8);
			} 
			else DataAccessHelper.CleanCommandParameters(deleteCommand);

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		#endregion

		#region Methods for data access
		
		/// <summary>
		/// Uses the same command as GetDepRegistrations. Here only EMPLOYEE_ID gets a value, and
		/// DEP_ID is not assigned.
		/// </summary>
		public Registrations GetRegistrations(Int32 employeeID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			Registrations registrations = new Registrations();
			dataAdapter.Fill(registrations);

			return registrations;
		}

		public Registrations GetRegistrationsBkp(Int32 employeeID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectBkpCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			Registrations registrations = new Registrations();
			dataAdapter.Fill(registrations);

			return registrations;
		}



		/// <summary>
		/// Collects the IDs of the enumerated employee rows into one list and loads their
		/// registrations in a single call. If no ID remains, it returns an empty set without
		/// touching the database.
		/// </summary>
		public Registrations GetEmployeeListRegistrations(IEnumerator employeeEnum, DateTime startDate, DateTime endDate)
		{			
			Registrations registrations = new Registrations();

			String employeeIDs = buildEmployeeIDsString(employeeEnum);

			if (employeeIDs == null  ||  employeeIDs.Length == 0) return registrations;
			
			dataAdapter.SelectCommand = getMultipleEmplSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			// The ID list and the parameter it belongs to are passed to
			// DataAccessHelper.FillByIDList, which performs the fill.
			DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDs, registrations);
			
			return registrations;
		}

		/// <summary>
		/// Joins the EMPLOYEE_ID values of the enumerated rows with ", ". For example, rows with
		/// IDs 3, 7 and 12, where 7 is a former employee and ShowFormerEmployees is off, give "3,
		/// 12".
		/// </summary>
		private String buildEmployeeIDsString(IEnumerator employeeEnum)
		{
			StringBuilder employeeIDs = new StringBuilder();

			// Resetting lets an enumerator that was already walked be read again from the start.
			// An enumerator that does not support Reset throws NotSupportedException here.
			employeeEnum.Reset();
			while(employeeEnum.MoveNext())
			{
				// Each element has to be a DataRow whose EMPLOYEE_ID holds an Int32; otherwise the
				// cast throws InvalidCastException.
				DataRow row = (DataRow) employeeEnum.Current;

				// Former employees are left out unless the options say to show them.
				if (!Configuration.Options.ShowFormerEmployees  &&  Employees.IsFormerEmployee(row)) continue;
				
				Int32 employeeID = (Int32) row["EMPLOYEE_ID"];
				// The separator is written only before the second and later IDs, so the text never
				// starts or ends with a comma.
				if (employeeIDs.Length > 0) employeeIDs.AppendFormat(", {0}", employeeID);
				else employeeIDs.Append(employeeID);				
			}

			return employeeIDs.ToString();
		}


		public Registrations GetEmployeeListRegistrationsBkp(IEnumerator employeeEnum, DateTime startDate, DateTime endDate)
		{
			Registrations registrations = new Registrations();

			String employeeIDs = buildEmployeeIDsString(employeeEnum);

			if (employeeIDs == null  ||  employeeIDs.Length == 0) return registrations;

			dataAdapter.SelectCommand = getMultipleEmplSelectBkpCommand(conn);
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDs, registrations);

			return registrations;
		}

		/// <summary>
		/// Uses the same command as GetRegistrations. Here only DEP_ID gets a value, and
		/// EMPLOYEE_ID is not assigned.
		/// </summary>
		public Registrations GetDepRegistrations(Int32 departmentID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			Registrations registrations = new Registrations();
			dataAdapter.Fill(registrations);

			return registrations;
		}

		public Registrations GetDepRegistrationsBkp(Int32 departmentID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectBkpCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
			
			Registrations registrations = new Registrations();
			dataAdapter.Fill(registrations);

			return registrations;
		}

		public void UpdateRegistrations(Registrations registrations)
		{
			UpdateRegistrations(registrations, null);
		}
		
		/// <summary>
		/// Saves the added, changed and deleted rows through the insert, update and delete
		/// procedures, inside the given transaction if there is one.
		/// </summary>
		public void UpdateRegistrations(Registrations registrations, SqlTransaction trans)
		{
			// Commands that are part of a transaction have to run on that transaction's
			// connection. Without a transaction, the instance's own connection is used.
			SqlConnection targetConnection = (trans == null) ? conn : trans.Connection;
			
			dataAdapter.InsertCommand = getInsertCommand(targetConnection, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(targetConnection, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(targetConnection, trans);
			
			// update the modified data
			DataHelper.UpdateSafely(dataAdapter, registrations);
		}

		public void InsertRegistrationsBKP(Registrations registrations)
		{
			InsertRegistrationsBKP(registrations, null);
		}
		
		/// <summary>
		/// Only InsertCommand is assigned. Any UpdateCommand or DeleteCommand set by an earlier
		/// UpdateRegistrations on this instance stays on the adapter.
		/// </summary>
		public void InsertRegistrationsBKP(Registrations registrations, SqlTransaction trans)
		{
			SqlConnection targetConnection = (trans == null) ? conn : trans.Connection;
			
			dataAdapter.InsertCommand = getInsertBKPCommand(targetConnection, trans);
			
			// update the modified data
			DataHelper.UpdateSafely(dataAdapter, registrations);
		}

		public void CopyRegistrationsFromBKP(Int32 employeeID, DateTime fromTime, DateTime toTime)
		{
			CopyRegistrationsFromBKP(employeeID, fromTime, toTime, null);
		}
		
		/// <summary>
		/// Runs the copy procedure once for one employee and time span. It uses the caller's
		/// transaction if given, otherwise the instance's connection.
		/// </summary>
		public void CopyRegistrationsFromBKP(Int32 employeeID, DateTime fromTime, DateTime toTime, SqlTransaction trans)
		{
			SqlConnection targetConnection = (trans == null) ? conn : trans.Connection;
			SqlCommand insertCommand = getCopyFromBKPCommand(targetConnection, trans);

			insertCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			insertCommand.Parameters[FROM_TIME_PARAM].Value = fromTime;
			insertCommand.Parameters[TO_TIME_PARAM].Value = toTime;

			try
			{
				// When a transaction is given, its connection is already open and belongs to the
				// caller, so it is only opened and closed here when there is no transaction.
				if (trans == null)
				{
					targetConnection.Open();
				}

				insertCommand.ExecuteNonQuery();
			}
			finally
			{
				// The close runs in finally, so the connection opened above is closed even if the
				// procedure fails. A caller's transaction connection is left open.
				if (trans == null)
				{
					targetConnection.Close();	
				}
			}
		}


		/// <summary>
		/// Deletes one registration by key on the instance's connection, without a transaction.
		/// Only REG_ID is given a value here.
		/// </summary>
		public void DeleteRegistrations(Int32 reg_id)
		{
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[REG_ID_PARAM].Value = reg_id;
		
			try
			{
				conn.Open();
				deleteCommand.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();		
			}
		}

		/// <summary>
		/// Deletes one employee's registrations between the two dates. REG_ID is not assigned here.
		/// </summary>
		public void DeleteRegistrations(Int32 employeeID, DateTime startDate, DateTime endDate)
		{
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			deleteCommand.Parameters[START_DATE_PARAM].Value = startDate;
			deleteCommand.Parameters[END_DATE_PARAM].Value = endDate;

			try
			{
				conn.Open();
				deleteCommand.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();		
			}
		}

		#endregion
	}
}
