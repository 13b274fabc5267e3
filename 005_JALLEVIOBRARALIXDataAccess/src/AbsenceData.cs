using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// A set of methods for manipulating ABSENCES
	/// </summary>
	public class AbsenceData
	{

		/// <summary>
		/// The parameter name used when passing ID to the database.
		/// </summary>
		public const string ID_PARAM = "@ID";

		/// <summary>
		/// The parameter name used when passing Employee ID to the database.
		/// </summary>
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";

		/// <summary>
		/// The parameter name used when passing Department ID to the database.
		/// </summary>
		public const string DEP_ID_PARAM = "@DEP_ID";

		/// <summary>
		/// The parameter name used when passing Reason Absence Type ID to the database.
		/// </summary>
		public const string REASON_ID_PARAM = "@REASON_ID";

		/// <summary>
		/// The parameter name used when passing DateFrom to the database.
		/// </summary>
		public const string DATE_FROM_PARAM = "@DATE_FROM";

		/// <summary>
		/// The parameter name used when passing DateTo to the database.
		/// </summary>
		public const string DATE_TO_PARAM = "@DATE_TO";

		/// <summary>
		/// The parameter name used when passing Part of day flag field to the database.
		/// </summary>
		public const string PART_OF_DAY_PARAM = "@PART_OF_DAY";

		/// <summary>
		/// The parameter name used when passing Rest of day to the database.
		/// </summary>
		public const string REST_OF_DAY_PARAM = "@REST_OF_DAY";

		/// <summary>
		/// The parameter name used when passing Reason Absence Type ID List to the database.
		/// </summary>
		public const string REASON_ID_LIST_PARAM = "@REASON_ID_LIST";

		/// <summary>
		/// The parameter name used when passing CheckRegs flag to the database.
		/// </summary>
		public const string CHECK_REGS_PARAM = "@CHECK_REGS";

		/// <summary>
		/// The parameter name used when passing minimal value of DATE_FROM for period absences.
		/// </summary>
		public const string DATE_FROM_MIN_PARAM = "@DATE_FROM_MIN";

		/// <summary>
		/// The parameter name used when passing maximal value of DATE_FROM for period absences.
		/// </summary>
		public const string DATE_FROM_MAX_PARAM = "@DATE_FROM_MAX";

		/// <summary>
		/// The parameter name used when passing minimal value of DATE_TO for period absences.
		/// </summary>
		public const string DATE_TO_MIN_PARAM = "@DATE_TO_MIN";

		/// <summary>
		/// The parameter name used when passing maximal value of DATE_TO for period absences.
		/// </summary>
		public const string DATE_TO_MAX_PARAM = "@DATE_TO_MAX";

		/// <summary>
		/// The parameter name used when passing end date of open absences to the database.
		/// </summary>
		public const string DATE_TO_OPEN_PARAM = "@DATE_TO_OPEN";

		/// <summary>
		/// The parameter name used when passing absences note field to the database.
		/// </summary>
		public const string NOTE_PARAM = "@NOTE";

		/// <summary>
		/// The parameter name used when passing manual day count to the database.
		/// </summary>
		public const string MANUAL_DAY_COUNT_PARAM = "@MANUAL_DAY_COUNT";

		#region Private Declaration

		/// <summary>
		/// Each command is built once per instance and reused, so one AbsenceData holds one
		/// parameter set per procedure. Calls on the same instance must not overlap, or one call's
		/// values overwrite another's.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand selectReasonAbsCommand;
		private SqlCommand selectReasonEmployeeAbsCommand;
		private SqlCommand selectPeriodAbsCommand;
		private SqlCommand selectMultipleReasonsCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		// Internal variables for public properties
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		/// <summary>
		/// A single adapter serves every method. Each select swaps in its own SelectCommand before
		/// Fill, and each save swaps in all three write commands.
		/// </summary>
		private SqlDataAdapter dataAdapter ;
		#endregion

		#region Constructors
		/// <summary>
		/// constructor
		/// </summary>
		public AbsenceData()
		{
			// Fill and Update open and close the connection themselves when it is closed, so no
			// select method here opens it.
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to ABSENCES, so result sets are
			// matched to the ABSENCES table and its columns.
			dataAdapter.TableMappings.Add("Table", "ABSENCES");
		}
		#endregion 

		#region Command Retrieval Methods

		//commands

		private SqlCommand getSelectCommand( SqlConnection conn )
		{
			// The command is created only on the first call. Later calls pass through the cleanup
			// helper instead, so values left by the previous caller are not carried into this one.
			if(selectCommand == null)
			{
				// One procedure serves every plain absence filter. Parameters a caller does not
				// set go through the cleanup path rather than keeping old values, and the
				// procedure decides which filters apply.
				selectCommand = new SqlCommand("[GetAbsences]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(CHECK_REGS_PARAM, SqlDbType.Bit, 1);
				selectCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8);
				// Bit flag telling the procedure whether the end date bound is open.
				selectCommand.Parameters.Add(DATE_TO_OPEN_PARAM, SqlDbType.Bit, 1);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			// The connection is reassigned on every call because the cached command outlives any
			// single caller's connection.
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getSelectReasonAbsCommand(SqlConnection conn)
		{
			if (selectReasonAbsCommand == null)
			{
				selectReasonAbsCommand = new SqlCommand("[GetReasonAbsences]");
				selectReasonAbsCommand.CommandType = CommandType.StoredProcedure;
				selectReasonAbsCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectReasonAbsCommand);
			}
			selectReasonAbsCommand.Connection = conn;
			return selectReasonAbsCommand;
		}

		private SqlCommand getSelectReasonEmployeeAbsCommand(SqlConnection conn)
		{
			if (selectReasonEmployeeAbsCommand == null)
			{
				selectReasonEmployeeAbsCommand = new SqlCommand("[GetReasonEmployeeAbsences]");
				selectReasonEmployeeAbsCommand.CommandType = CommandType.StoredProcedure;
				selectReasonEmployeeAbsCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4);
				selectReasonEmployeeAbsCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectReasonEmployeeAbsCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8);
				selectReasonEmployeeAbsCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectReasonEmployeeAbsCommand);
			}
			selectReasonEmployeeAbsCommand.Connection = conn;
			return selectReasonEmployeeAbsCommand;
		}

		private SqlCommand getSelectPeriodAbsCommand(SqlConnection conn)
		{
			if (selectPeriodAbsCommand == null)
			{
				selectPeriodAbsCommand = new SqlCommand("[GetPeriodAbsences]");
				selectPeriodAbsCommand.CommandType = CommandType.StoredProcedure;
				// The reason list travels as one comma-separated string of at most 512 characters,
				// not as a table parameter. Longer values are cut to that size when sent.
				selectPeriodAbsCommand.Parameters.Add(REASON_ID_LIST_PARAM, SqlDbType.VarChar, 512);
				selectPeriodAbsCommand.Parameters.Add(DATE_FROM_MIN_PARAM, SqlDbType.DateTime, 8);
				selectPeriodAbsCommand.Parameters.Add(DATE_FROM_MAX_PARAM, SqlDbType.DateTime, 8);
				selectPeriodAbsCommand.Parameters.Add(DATE_TO_MIN_PARAM, SqlDbType.DateTime, 8);
				selectPeriodAbsCommand.Parameters.Add(DATE_TO_MAX_PARAM, SqlDbType.DateTime, 8);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectPeriodAbsCommand);
			}
			selectPeriodAbsCommand.Connection = conn;
			return selectPeriodAbsCommand;
		}

		/// <summary>
		/// Unlike the other selects, this getter also sets a transaction. The command therefore
		/// must be reassigned on each call, or a transaction from an earlier call would stay
		/// attached.
		/// </summary>
		private SqlCommand getSelectMultipleReasonsCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (selectMultipleReasonsCommand == null)
			{
				selectMultipleReasonsCommand = new SqlCommand("[GetAbsencesMultipleReasons]");
				selectMultipleReasonsCommand.CommandType = CommandType.StoredProcedure;
				selectMultipleReasonsCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectMultipleReasonsCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8);
				selectMultipleReasonsCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8);
				selectMultipleReasonsCommand.Parameters.Add(REASON_ID_LIST_PARAM, SqlDbType.VarChar, 512);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectMultipleReasonsCommand);
			}
			selectMultipleReasonsCommand.Connection = conn;
			// Set even when null, which detaches a transaction left from a previous use.
			selectMultipleReasonsCommand.Transaction = trans;
			return selectMultipleReasonsCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if(insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertAbsences]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter. After each inserted row the adapter writes the ID the
				// procedure returns back into the row's ID column, so the row carries its database
				// key afterwards.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				// The fourth argument binds each parameter to a column of the same name in the row
				// being saved. Renaming a column in the table breaks this mapping.
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID");
				insertCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8, "DATE_FROM");
				insertCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8, "DATE_TO");
				insertCommand.Parameters.Add(PART_OF_DAY_PARAM, SqlDbType.Bit, 1, "PART_OF_DAY");
				insertCommand.Parameters.Add(REST_OF_DAY_PARAM, SqlDbType.Bit, 1, "REST_OF_DAY");
				// NOTE is sent as NVarChar with a size of 512, so longer notes are cut to 512
				// characters.
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 512, "NOTE");
				insertCommand.Parameters.Add(MANUAL_DAY_COUNT_PARAM, SqlDbType.Int, 4, "MANUAL_DAY_COUNT");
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
			if(updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateAbsences]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The row is located by the ID it had when loaded (Original). If ID were edited in
				// the row, the stored record is still updated.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID");
				updateCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8, "DATE_FROM");
				updateCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8, "DATE_TO");
				updateCommand.Parameters.Add(PART_OF_DAY_PARAM, SqlDbType.Bit, 1, "PART_OF_DAY");
				updateCommand.Parameters.Add(REST_OF_DAY_PARAM, SqlDbType.Bit, 1, "REST_OF_DAY");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 512, "NOTE");
				updateCommand.Parameters.Add(MANUAL_DAY_COUNT_PARAM, SqlDbType.Int, 4, "MANUAL_DAY_COUNT");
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
			if(deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteAbsences]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Also used by DeleteAbsences(int), which sets this value by hand instead of
				// taking it from a row.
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

		#endregion

		#region Select methods

		/// <summary>
		/// Selects all records from the ABSENCES table ordered by DATE_FROM
		/// </summary>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetAbsences( ) 
		{
			// Every filter parameter is left as the cleanup path set it, so the procedure applies
			// no filter and returns all absences.
			dataAdapter.SelectCommand = getSelectCommand( conn );
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects the specified record from the ABSENCES table
		/// </summary>
		/// <param name="id">Primary key</param>
		/// <returns></returns>
		public Absences GetAbsences(int id)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			// Only ID is set, and all other filters stay unset.
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by REASON_ID
		/// </summary>
		/// <param name="reasonID">absence cause Id</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetReasonAbsences(int reasonID)
		{
			dataAdapter.SelectCommand = getSelectReasonAbsCommand( conn );
			dataAdapter.SelectCommand.Parameters[REASON_ID_PARAM].Value = reasonID;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by REASON_ID, EMPLOYEE_ID, DATE_FROM and DATE_TO
		/// </summary>
		/// <param name="reasonID">absence cause ID</param>
		/// <param name="employeeID">Employee ID</param>
		/// <param name="startDate">Start Date</param>
		/// <param name="endDate">End Date</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetReasonEmployeeAbsences(int reasonID, int employeeID, DateTime startDate, DateTime endDate)
		{
			dataAdapter.SelectCommand = getSelectReasonEmployeeAbsCommand( conn );
			dataAdapter.SelectCommand.Parameters[REASON_ID_PARAM].Value = reasonID;
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by EMPLOYEE_ID
		/// </summary>
		/// <param name="employeeID">Employee ID</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetEmployeeAbsences(int employeeID)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by EMPLOYEE_ID and DATE_FROM (open interval)
		/// </summary>
		/// <param name="employeeID">Employee ID</param>
		/// <param name="startDate">Start date</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetEmployeeAbsences(int employeeID, DateTime startDate)
		{
			// Only the start date is given, so the end of the range stays unset (open interval).
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by EMPLOYEE_ID, DATE_FROM and DATE_TO
		/// </summary>
		/// <param name="employeeID">Employee ID</param>
		/// <param name="startDate">Start date</param>
		/// <param name="endDate">End date</param>
		/// <param name="endDateOpen">End date open (true or false)</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetEmployeeAbsences(int employeeID, DateTime startDate, DateTime endDate, bool endDateOpen)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;
			// The open-end flag is sent with the end date. With endDateOpen true the procedure
			// treats the end bound as open.
			dataAdapter.SelectCommand.Parameters[DATE_TO_OPEN_PARAM].Value = endDateOpen;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table for given employee list, with given DATE_FROM (open interval)
		/// </summary>
		/// <param name="employeeList">Employee list</param>
		/// <param name="startDate">Start date</param>
		/// <returns>Data sorted by EMPLOYEE_ID and DATE_FROM</returns>
		public Absences GetEmployeeListAbsences(IList<System.Data.DataRow> employeeList, DateTime startDate)
		{
			// All employees fill this one table, so the result is the union of their absences. An
			// empty list, or a list of only former employees, returns an empty table.
			Absences absences = new Absences();
			
			foreach (System.Data.DataRow row in employeeList)
			{
				// Former employees are skipped unless the ShowFormerEmployees option is on, so no
				// query is sent for them.
				if (Configuration.Options.ShowFormerEmployees || !Employees.IsFormerEmployee(row))
				{
					// Throws if EMPLOYEE_ID is DBNull or is not an int.
					int emplID = (int)row["EMPLOYEE_ID"];
					// The command is fetched again on every loop pass, so each employee's query
					// starts from the cleanup path. This costs one database round trip per listed
					// employee.
					dataAdapter.SelectCommand = getSelectCommand( conn );
					dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = emplID;
					dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
					// Fill appends to the existing rows instead of replacing them. The rows stay
					// in the order of the employee list, then as each call returns them.
					dataAdapter.Fill(absences);
				}
			}
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table for given employee list, with given DATE_FROM and DATE_TO
		/// </summary>
		/// <param name="employeeList">Employee list</param>
		/// <param name="startDate">Start date</param>
		/// <param name="endDate">End date</param>
		/// <param name="endDateOpen">End date open (true or false)</param>
		/// <returns>Data sorted by EMPLOYEE_ID and DATE_FROM</returns>
		public Absences GetEmployeeListAbsences(IList<System.Data.DataRow> employeeList, DateTime startDate, DateTime endDate, bool endDateOpen)
		{
			// Same pattern as the overload above, with an end date and open-end flag. One query is
			// sent per included employee, and all rows go into one table.
			Absences absences = new Absences();

			foreach (System.Data.DataRow row in employeeList)
			{
				if (Configuration.Options.ShowFormerEmployees || !Employees.IsFormerEmployee(row))
				{
					int emplID = (int)row["EMPLOYEE_ID"];
					dataAdapter.SelectCommand = getSelectCommand( conn );
					dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = emplID;
					dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
					dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;
					dataAdapter.SelectCommand.Parameters[DATE_TO_OPEN_PARAM].Value = endDateOpen;
					dataAdapter.Fill(absences);
				}
			}
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by DEP_ID, DATE_FROM - DATE_TO
		/// </summary>
		/// <param name="departmentID">Department ID</param>
		/// <param name="startDate">Start date</param>
		/// <param name="endDate">End date</param>
		/// <param name="endDateOpen">End date open (true or false)</param>
		/// <param name="checkRegPlan">flag for check registration plans</param>
		/// <returns>Data sorted by EMPLOYEE_ID and DATE_FROM</returns>
		public Absences GetDepartmentAbsences(int departmentID, DateTime startDate, DateTime endDate, bool endDateOpen, bool checkRegPlan)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			// checkRegPlan is sent as the CHECK_REGS bit. Each department overload sets it, so the
			// procedure always gets an explicit value.
			dataAdapter.SelectCommand.Parameters[CHECK_REGS_PARAM].Value = checkRegPlan;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;
			dataAdapter.SelectCommand.Parameters[DATE_TO_OPEN_PARAM].Value = endDateOpen;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}
		
		/// <summary>
		/// Selects records from the ABSENCES table filtered by DEP_ID and DATE_FROM (open interval)
		/// </summary>
		/// <param name="departmentID">Department ID</param>
		/// <param name="startDate">Start date</param>
		/// <param name="checkRegPlan">flag for check registration plans</param>
		/// <returns>Data sorted by EMPLOYEE_ID and DATE_FROM</returns>
		public Absences GetDepartmentAbsences(int departmentID, DateTime startDate, bool checkRegPlan)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[CHECK_REGS_PARAM].Value = checkRegPlan;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}
		
		/// <summary>
		/// Selects records from the ABSENCES table filtered by DEP_ID
		/// </summary>
		/// <param name="departmentID">Department ID</param>
		/// <param name="checkRegPlan">flag for check registration plans</param>
		/// <returns>Data sorted by EMPLOYEE_ID and DATE_FROM</returns>
		public Absences GetDepartmentAbsences(int departmentID, bool checkRegPlan)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[CHECK_REGS_PARAM].Value = checkRegPlan;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		/// <summary>
		/// Selects records from the ABSENCES table filtered by REASON_ID_LIST and DATE_FROM and DATE_TO  with min and max valuse, for period absences
		/// </summary>
		/// <param name="reasonIDList">Absences Reason ID List</param>
		/// <param name="dateFromMin">Min value for DATE_FROM</param>
		/// <param name="dateFromMax">Max value for DATE_FROM</param>
		/// <param name="dateToMin">Min value for DATE_TO</param>
		/// <param name="dateToMax">Max value for DATE_TO</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetPeriodAbsences(string reasonIDList, DateTime dateFromMin, DateTime dateFromMax, DateTime dateToMin, DateTime dateToMax)
		{
			dataAdapter.SelectCommand = getSelectPeriodAbsCommand(conn);
			dataAdapter.SelectCommand.Parameters[REASON_ID_LIST_PARAM].Value = reasonIDList;
			// Sentinels mean "no bound": DateTime.MaxValue for a minimum and DateTime.MinValue for
			// a maximum are sent as NULL. For example, dateFromMin = DateTime.MaxValue sends NULL
			// for @DATE_FROM_MIN. Any other value, including MinValue for a minimum, is sent
			// unchanged.
			dataAdapter.SelectCommand.Parameters[DATE_FROM_MIN_PARAM].Value = (dateFromMin != DateTime.MaxValue ? (object)dateFromMin : DBNull.Value);
			dataAdapter.SelectCommand.Parameters[DATE_FROM_MAX_PARAM].Value = (dateFromMax != DateTime.MinValue ? (object)dateFromMax : DBNull.Value);
			dataAdapter.SelectCommand.Parameters[DATE_TO_MIN_PARAM].Value = (dateToMin != DateTime.MaxValue ? (object)dateToMin : DBNull.Value);
			dataAdapter.SelectCommand.Parameters[DATE_TO_MAX_PARAM].Value = (dateToMax != DateTime.MinValue ? (object)dateToMax : DBNull.Value);
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}
		/// <summary>
		/// Selects records from the ABSENCES table filtered by REASON_ID_LIST and DATE_FROM and DATE_TO with min and max valuse, for period absences
		/// </summary>
		/// <param name="reasonID">absence cause</param>
		/// <param name="dateFromMin">Min value for DATE_FROM</param>
		/// <param name="dateFromMax">Max value for DATE_FROM</param>
		/// <param name="dateToMin">Min value for DATE_TO</param>
		/// <param name="dateToMax">Max value for DATE_TO</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetPeriodAbsences(int reasonID, object dateFromMin, object dateFromMax, object dateToMin, object dateToMax)
		{
			dataAdapter.SelectCommand = getSelectPeriodAbsCommand(conn);
			// A single reason goes through the list parameter as its text, for example 7 becomes
			// "7".
			dataAdapter.SelectCommand.Parameters[REASON_ID_LIST_PARAM].Value = reasonID.ToString();
			dataAdapter.SelectCommand.Parameters[DATE_FROM_MIN_PARAM].Value = dateFromMin;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_MAX_PARAM].Value = dateFromMax;
			dataAdapter.SelectCommand.Parameters[DATE_TO_MIN_PARAM].Value = dateToMin;
			dataAdapter.SelectCommand.Parameters[DATE_TO_MAX_PARAM].Value = dateToMax;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		#endregion // select methods

		#region Update methods

		/// <summary>
		/// Saves inserted, updated and deleted rows in the ABSENCES table
		/// </summary>
		/// <param name="absences">DataTable with inserted, updated or deleted rows</param>
		public void UpdateAbsences(Absences absences) 
		{
			UpdateAbsences(absences, null);
		}

		/// <summary>
		/// Saves inserted, updated and deleted rows of the ABSENCES table. Uses the provided transaction.
		/// </summary>
		/// <param name="absences">DataTable with inserted, updated or deleted rows</param>
		/// <param name="trans">The SqlTransaction to use</param>
		public void UpdateAbsences(Absences absences, SqlTransaction trans) 
		{
			// With a transaction, its connection is used and all three commands join it, so the
			// whole save commits or rolls back together. Without one, the instance's own
			// connection is used.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( conn, trans );
			dataAdapter.UpdateCommand = getUpdateCommand( conn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( conn, trans );
			// Inserted, modified and deleted rows are routed to the matching command by row state.
			// Unchanged rows are not sent.
			DataHelper.UpdateSafely(dataAdapter, absences);
		}

		/// <summary>
		/// Deletes specific Absence
		/// </summary>
		/// <param name="id">Absence ID</param>
		public void DeleteAbsences(int id)
		{
			// Runs outside any transaction on the instance's own connection. Open throws if that
			// connection is already open.
			SqlCommand cmd = getDeleteCommand( conn, null );
			cmd.Parameters[ID_PARAM].Value = id;
			try
			{
				conn.Open();
				// The number of affected rows is not checked, so an ID with no matching record
				// passes without error.
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// The connection is closed even when the delete throws, so the next call on this
				// instance can open it again.
				conn.Close();
			}
		}

		#endregion // save methods

		#region Poani

		/// <summary>
		/// Selects records of absences with given EMPLOYEE_ID, DATE_FROM and DATE_TO
		/// for which multiple reason for absence are present
		/// </summary>
		/// <param name="employeeID">Employee ID including former employees</param>
		/// <param name="dateFrom">DATE_FROM</param>
		/// <param name="dateTo">DATE_TO</param>
		/// <param name="validKeyIDString">Valid key ID string (for example =1,2,3,4,10)</param>
		/// <returns>Data sorted by DATE_FROM</returns>
		public Absences GetAbsencesMultipleReasons(int employeeID, DateTime dateFrom, DateTime dateTo, string validKeyIDString)
		{
			// No transaction is passed here. The parameter exists only so the command's
			// Transaction is reset.
			dataAdapter.SelectCommand = getSelectMultipleReasonsCommand(conn, null);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = dateFrom;
			dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = dateTo;
			// The key list goes through the same 512-character list parameter used for the reason
			// ID list.
			dataAdapter.SelectCommand.Parameters[REASON_ID_LIST_PARAM].Value = validKeyIDString;
			Absences absences = new Absences();
			dataAdapter.Fill(absences);
			return absences;
		}

		#endregion // Poani

	}
}
