/*
 * Reads and writes employee data in SQL Server, mostly through stored procedures. Each instance
 * owns one SqlConnection built from Configuration.ConnectionString and one SqlDataAdapter. Private
 * getters build each SqlCommand on first use and cache it in a field; on later use they pass it to
 * DataAccessHelper.CleanCommandParameters and rebind its connection and, where given, its
 * transaction. Public methods fetch a command and set its inputs, then either let the adapter fill
 * an Employees set or a DataTable, or open the connection, execute, read a scalar, reader or
 * output parameter, and close the connection in a finally block. Because the connection, adapter
 * and cached commands are shared instance state, calls on one instance must run one after another.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;

using System.Collections.Generic;
using System.Text;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class EmployeeData
	{
		/// <summary>
		/// Parameter names passed to the stored procedures and ad hoc SQL below; each must match
		/// the parameter name the procedure or statement declares, including the leading @.
		/// </summary>
		public const string ORIGINAL_EMPLOYEE_ID_PARAM = "@ORIGINAL_EMPLOYEE_ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string TABLE_NR_PARAM = "@TABLE_NR";
		public const string SALARY_NR_PARAM = "@SALARY_NR";
		public const string CARD_ID_PARAM = "@CARD_ID";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string LAST_NAME_PARAM = "@LAST_NAME";
        public const string FIRST_NAME_PARAM = "@FIRST_NAME";
		public const string FULL_NAME_PARAM = "@FULL_NAME";
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";	    
		public const string POSITION_ID_PARAM = "@POSITION_ID";
        public const string SOCIALSECURITY_ID_PARAM = "@SOCIALSECURITY_ID";
		public const string GIRO_PARAM = "@GIRO";
		public const string MUNICIPALITY_ID_PARAM = "@MUNICIPALITY_ID";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string GENDER_PARAM = "@GENDER";
		public const string MARITAL_PARAM = "@MARITAL";
		public const string PICTURE_ID_PARAM = "@PICTURE_ID";
		
		public const string EMPLOYEE_IMG_PARAM = "@EMPLOYEE_IMG";

		public const string MEMO_PARAM = "@MEMO";
		public const string EXISTS_PARAM = "@EXISTS";

		public const string CHECK_PLAN_PARAM = "@CHECK_PLAN";
		public const string CHECK_REGS_PARAM = "@CHECK_REGS";

		public const string DATE_FROM_PARAM = "@DATE_FROM";
		public const string DATE_TO_PARAM = "@DATE_TO";
        public const string BIRTH_DATE_PARAM = "@BIRTH_DATE";

        public const string SALARY_PERIOD_SET_ID_PARAM = "@SALARY_PERIOD_SET_ID";
        
        public const string VALID_RULE_SET_ID_PARAM = "@VALID_RULE_SET_ID";
        public const string LAST_CHANGED_PARAM = "@LAST_CHANGED";
        public const string USER_ID_PARAM = "@USER_ID";

		// remember to open the connection whenever using SqlCommands!
        private SqlConnection conn = new SqlConnection(
          Configuration.ConnectionString
        );

		/// <summary>
		/// Lazily built commands, created by their getter on first call and reused by every later
		/// call on this instance, so parameter values set by one call are still on the command when
		/// the next call fetches it.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand selectInternalCommand;
		private SqlCommand selectCommandEmpImg;
		private SqlCommand selectCommandEmpMemo;
		private SqlCommand selectEmployeeSearchTextCommand;
		private SqlCommand checkEmplCommand;

		/// <summary>
		/// Write commands; the insert, update and delete commands are bound to row columns so the
		/// adapter can drive them row by row from a changed Employees set.
		/// </summary>
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand updateCommandEmpImg;
		private SqlCommand updateCommandEmpMemo;
		private SqlCommand deleteCommand;

		/// <summary>
		/// Single-value lookups whose result comes back through an output parameter rather than a
		/// result set.
		/// </summary>
		private SqlCommand empBirthDateSelectCommand;
		private SqlCommand empRegionSelectCommand;
		private SqlCommand empFreeCardIDSelectCommand;
		private SqlCommand empGiroSelectCommand;

		/// <summary>
		/// One adapter serves every fill and batch update; each public method assigns the command
		/// it needs before use, overwriting whatever the previous call left there.
		/// </summary>
		private SqlDataAdapter dataAdapter;
  
		/// <summary>
		/// The adapter's default result-set name Table is mapped to EMPLOYEES, so a fill writes its
		/// rows under that table name rather than a generated one.
		/// </summary>
		public EmployeeData() {
            dataAdapter = new SqlDataAdapter();
            dataAdapter.TableMappings.Add("Table", "EMPLOYEES");	
		}  
  
		/// <summary>
		/// Shared by every Employees query: GetEmployees() sets no parameter, GetEmployees(int)
		/// sets only the ID, GetDepartmentEmployees only the department, and
		/// GetDepartmentPlanEmployees the department, both flags and the date range.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn) {
			if (selectCommand == null) {
				selectCommand = new SqlCommand("[GetEmployees]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// parameters:
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(CHECK_PLAN_PARAM, SqlDbType.Bit, 1);
				selectCommand.Parameters.Add(CHECK_REGS_PARAM, SqlDbType.Bit, 1);
				selectCommand.Parameters.Add(DATE_FROM_PARAM, SqlDbType.DateTime, 8);
				selectCommand.Parameters.Add(DATE_TO_PARAM, SqlDbType.DateTime, 8);
			} else {
                // On reuse, the cached command keeps its parameter collection and is passed to the
                // helper before new values are set.
                DataAccessHelper.CleanCommandParameters(selectCommand);
			}           

			selectCommand.Connection = conn;
			return selectCommand;
		}
        
        /// <summary>
        /// Unlike the other getters this builds a fresh plain-text command per call, because the ID
        /// list is baked into the SQL text and differs from call to call.
        /// </summary>
        private SqlCommand getSelectListCommand(SqlConnection conn, IList<int> employeeIDs)
        {
            // The column list comes from EmployeeRecord, so the selected columns stay in step with
            // what the EmployeeRecord(DataRow) constructor reads.
            string employeeFields = CommonFunctions.BuildCommaSepList(EmployeeRecord.GetNeededEmployeeFieldList());
            string employees = CommonFunctions.BuildCommaSepList(employeeIDs);

            // For IDs 3, 7 and 9 and a helper that joins with commas, the text ends in WHERE
            // EMPLOYEE_ID IN (3,7,9); the IDs are ints, so no quoting is involved.
            string sql = string.Format(@"SELECT {0} FROM EMPLOYEES WHERE EMPLOYEE_ID IN ({1})", 
                employeeFields, 
                employees);

            SqlCommand command = new SqlCommand(sql);
            command.Connection = conn;

            return command;
        }

		/// <summary>
		/// The internal-employee procedure takes no parameters, so none are added on first build.
		/// </summary>
		private SqlCommand getSelectInternalCommand(SqlConnection conn) {
			if (selectInternalCommand == null) {
				selectInternalCommand = new SqlCommand("[GetInternalEmployees]");
				selectInternalCommand.CommandType = CommandType.StoredProcedure;
			} else {
                DataAccessHelper.CleanCommandParameters(selectInternalCommand);
			}

			selectInternalCommand.Connection = conn;
			return selectInternalCommand;
		}

		/// <summary>
		/// Unlike the plain select getters, this also attaches the given transaction, which the one
		/// caller passes as null.
		/// </summary>
		private SqlCommand getSelectEmployeeSearchTextCommand(SqlConnection sqlConnection, SqlTransaction trans) {
			if (selectEmployeeSearchTextCommand == null) {
				selectEmployeeSearchTextCommand = new SqlCommand("[GetEmployeeSearchTexts]");
				selectEmployeeSearchTextCommand.CommandType = CommandType.StoredProcedure;
				// parameters:
				selectEmployeeSearchTextCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
			} else {
                DataAccessHelper.CleanCommandParameters(selectEmployeeSearchTextCommand);
			}
			selectEmployeeSearchTextCommand.Connection = conn;
			selectEmployeeSearchTextCommand.Transaction = trans;
			return selectEmployeeSearchTextCommand;
		}

		/// <summary>
		/// The procedure returns the picture as its first result column; GetEmployeeImage reads it
		/// with ExecuteScalar.
		/// </summary>
		private SqlCommand getEmpImgSelectCommand(SqlConnection conn) {
			if (selectCommandEmpImg == null) {
				selectCommandEmpImg = new SqlCommand("[GetEmployeeImage]");
				selectCommandEmpImg.CommandType = CommandType.StoredProcedure;
				selectCommandEmpImg.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);			
			} else {
				DataAccessHelper.CleanCommandParameters(selectCommandEmpImg);
			}

			selectCommandEmpImg.Connection = conn;
			return selectCommandEmpImg;
		}

		private SqlCommand getEmpMemoSelectCommand(SqlConnection conn) {
			if (selectCommandEmpMemo == null) {
				selectCommandEmpMemo = new SqlCommand("[GetEmployeeMemo]");
				selectCommandEmpMemo.CommandType = CommandType.StoredProcedure;
				selectCommandEmpMemo.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);			
				// The memo comes back through this output parameter, capped at 2048 characters,
				// not as a result set.
				selectCommandEmpMemo.Parameters.Add(MEMO_PARAM, SqlDbType.NVarChar, 2048).Direction = ParameterDirection.Output;
			} else {
				DataAccessHelper.CleanCommandParameters(selectCommandEmpMemo);
			}

			selectCommandEmpMemo.Connection = conn;
			return selectCommandEmpMemo;
		}

		/// <summary>
		/// One command answers three questions: callers set exactly one of the ID, card ID or
		/// salary number inputs and read the bit back from the EXISTS output.
		/// </summary>
		private SqlCommand getCheckEmplCommand(SqlConnection sqlConnection) {
			if (checkEmplCommand == null) {
				checkEmplCommand = new SqlCommand("[CheckEmployeeExists]");
				checkEmplCommand.CommandType = CommandType.StoredProcedure;
				checkEmplCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);
				checkEmplCommand.Parameters.Add(CARD_ID_PARAM, SqlDbType.NVarChar, 10);
				checkEmplCommand.Parameters.Add(SALARY_NR_PARAM, SqlDbType.NVarChar, 10);
				checkEmplCommand.Parameters.Add(EXISTS_PARAM, SqlDbType.Bit).Direction = ParameterDirection.Output;
			} else {
				DataAccessHelper.CleanCommandParameters(checkEmplCommand);
			}

			checkEmplCommand.Connection = conn;
			return checkEmplCommand;
		}

		/// <summary>
		/// Birth date is returned through the output parameter, which GetEmployeeBirthDate hands
		/// back unconverted.
		/// </summary>
		private SqlCommand getEmpBirthDateSelectCommand(SqlConnection sqlConnection) {
			if (empBirthDateSelectCommand == null) {
				empBirthDateSelectCommand = new SqlCommand("[GetEmployeeBirthDate]");
				empBirthDateSelectCommand.CommandType = CommandType.StoredProcedure;
				empBirthDateSelectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);
				empBirthDateSelectCommand.Parameters.Add(BIRTH_DATE_PARAM, SqlDbType.DateTime).Direction = ParameterDirection.Output;
			} else {
				DataAccessHelper.CleanCommandParameters(empBirthDateSelectCommand);
			}

			empBirthDateSelectCommand.Connection = conn;
			return empBirthDateSelectCommand;
		}

        /// <summary>
        /// The giro value comes back as an NVarChar(20) output parameter.
        /// </summary>
        private SqlCommand getEmpGiroSelectCommand(SqlConnection sqlConnection)
        {
            if (empGiroSelectCommand == null) {
                empGiroSelectCommand = new SqlCommand("[GetEmployeeGiro]");
                empGiroSelectCommand.CommandType = CommandType.StoredProcedure;
                empGiroSelectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);
                empGiroSelectCommand.Parameters.Add(GIRO_PARAM, SqlDbType.NVarChar, 20).Direction = ParameterDirection.Output;                
            } else {
                DataAccessHelper.CleanCommandParameters(empGiroSelectCommand);
            }

			empGiroSelectCommand.Connection = conn;
			return empGiroSelectCommand;
        }

		/// <summary>
		/// The municipality ID comes back as an Int output parameter.
		/// </summary>
		private SqlCommand getEmpRegionSelectCommand(SqlConnection sqlConnection) {
			if (empRegionSelectCommand == null) {
				empRegionSelectCommand = new SqlCommand("[GetEmployeeMunicRegion]");
				empRegionSelectCommand.CommandType = CommandType.StoredProcedure;
				empRegionSelectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);
				empRegionSelectCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int).Direction = ParameterDirection.Output;				
			} else {
                DataAccessHelper.CleanCommandParameters(empRegionSelectCommand);
			}

			empRegionSelectCommand.Connection = conn;
			return empRegionSelectCommand;
		}

		/// <summary>
		/// Takes no input; the procedure writes a card ID into the single output parameter.
		/// </summary>
		private SqlCommand getEmpFreeCardIDSelectCommand(SqlConnection sqlConnection) {
			if (empFreeCardIDSelectCommand == null) {
				empFreeCardIDSelectCommand = new SqlCommand("[GetEmployeeFreeCardID]");
				empFreeCardIDSelectCommand.CommandType = CommandType.StoredProcedure;
				// Here CARD_ID is an Int output, whereas the check, insert and update commands
				// declare the same name as NVarChar(10).
				empFreeCardIDSelectCommand.Parameters.Add(CARD_ID_PARAM, SqlDbType.Int).Direction = ParameterDirection.Output;				
			} else {
                DataAccessHelper.CleanCommandParameters(empFreeCardIDSelectCommand);
			}

			empFreeCardIDSelectCommand.Connection = conn;
			return empFreeCardIDSelectCommand;
		}

		/// <summary>
		/// Each parameter carries a source column, so during an adapter update the value is read
		/// from the matching column of every inserted row.
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
			if (insertCommand == null) {                
				insertCommand = new SqlCommand("[InsertEmployees]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// parameters:
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID").Direction = ParameterDirection.InputOutput;
				// EMPLOYEE_ID, added above as InputOutput, lets the procedure send back the key it
				// stored; with the command's default UpdatedRowSource the adapter copies output
				// values into the inserted row.
				insertCommand.Parameters.Add(TABLE_NR_PARAM, SqlDbType.Int, 4, "TABLE_NR");	
				insertCommand.Parameters.Add(SALARY_NR_PARAM, SqlDbType.NVarChar, 10, "SALARY_NR");
				insertCommand.Parameters.Add(CARD_ID_PARAM, SqlDbType.NVarChar, 10, "CARD_ID");
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommand.Parameters.Add(LAST_NAME_PARAM, SqlDbType.NVarChar, 30, "LAST_NAME");			
				insertCommand.Parameters.Add(FIRST_NAME_PARAM, SqlDbType.NVarChar, 20, "FIRST_NAME");
				// FULL_NAME is output only: the procedure supplies it and the adapter writes it
				// back to the row, so anything the caller puts in that column is not sent.
				insertCommand.Parameters.Add(FULL_NAME_PARAM, SqlDbType.NVarChar, 50, "FULL_NAME").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				insertCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4, "POSITION_ID");
                insertCommand.Parameters.Add(SOCIALSECURITY_ID_PARAM, SqlDbType.NVarChar, 20, "SOCIALSECURITY_ID");
				insertCommand.Parameters.Add(GIRO_PARAM, SqlDbType.NVarChar, 20, "GIRO");
				insertCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int, 2, "MUNICIPALITY_ID");
				insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				insertCommand.Parameters.Add(GENDER_PARAM, SqlDbType.TinyInt, 1, "GENDER");
				insertCommand.Parameters.Add(MARITAL_PARAM, SqlDbType.TinyInt, 1, "MARITAL");				
				insertCommand.Parameters.Add(BIRTH_DATE_PARAM, SqlDbType.DateTime, 8, "BIRTH_DATE");

                // These four trailing parameters must match the procedure's signature in name;
                // inserts and updates declare the same set.
                insertCommand.Parameters.Add(SALARY_PERIOD_SET_ID_PARAM, SqlDbType.Int, 4, "SALARY_PERIOD_SET_ID");
                insertCommand.Parameters.Add(VALID_RULE_SET_ID_PARAM, SqlDbType.Int, 4, "VALID_RULE_SET_ID");
                insertCommand.Parameters.Add(LAST_CHANGED_PARAM, SqlDbType.DateTime, 8, "LAST_CHANGED");
                insertCommand.Parameters.Add(USER_ID_PARAM, SqlDbType.Int, 4, "USER_ID");
			} else {
                DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		/// <summary>
		/// Mirrors the insert command, plus the original key, so the procedure can find a row even
		/// when its EMPLOYEE_ID was edited.
		/// </summary>
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommand == null) {
				updateCommand = new SqlCommand("[UpdateEmployees]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				// parameters:
				updateCommand.Parameters.Add(ORIGINAL_EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID").SourceVersion = DataRowVersion.Original;
				// The current EMPLOYEE_ID is sent alongside the original one added above it, which
				// reads DataRowVersion.Original; for a row whose ID changed from 5 to 8, the
				// original parameter carries 5 and this one 8.
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(TABLE_NR_PARAM, SqlDbType.Int, 4, "TABLE_NR");	
				updateCommand.Parameters.Add(SALARY_NR_PARAM, SqlDbType.NVarChar, 10, "SALARY_NR");
				updateCommand.Parameters.Add(CARD_ID_PARAM, SqlDbType.NVarChar, 10, "CARD_ID");
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				updateCommand.Parameters.Add(LAST_NAME_PARAM, SqlDbType.NVarChar, 30, "LAST_NAME");			
				updateCommand.Parameters.Add(FIRST_NAME_PARAM, SqlDbType.NVarChar, 20, "FIRST_NAME");
				// As on insert, the full name is produced by the procedure and copied back into
				// the updated row.
				updateCommand.Parameters.Add(FULL_NAME_PARAM, SqlDbType.NVarChar, 50, "FULL_NAME").Direction = ParameterDirection.Output;
				updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");		
				updateCommand.Parameters.Add(POSITION_ID_PARAM, SqlDbType.Int, 4, "POSITION_ID");
                updateCommand.Parameters.Add(SOCIALSECURITY_ID_PARAM, SqlDbType.NVarChar, 20, "SOCIALSECURITY_ID");
                updateCommand.Parameters.Add(GIRO_PARAM, SqlDbType.NVarChar, 20, "GIRO");
				updateCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int, 2, "MUNICIPALITY_ID");
				updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				updateCommand.Parameters.Add(GENDER_PARAM, SqlDbType.TinyInt, 1, "GENDER");
				updateCommand.Parameters.Add(MARITAL_PARAM, SqlDbType.TinyInt, 1, "MARITAL");				
				updateCommand.Parameters.Add(BIRTH_DATE_PARAM, SqlDbType.DateTime, 8, "BIRTH_DATE");

                updateCommand.Parameters.Add(SALARY_PERIOD_SET_ID_PARAM, SqlDbType.Int, 4, "SALARY_PERIOD_SET_ID");
                updateCommand.Parameters.Add(VALID_RULE_SET_ID_PARAM, SqlDbType.Int, 4, "VALID_RULE_SET_ID");
                updateCommand.Parameters.Add(LAST_CHANGED_PARAM, SqlDbType.DateTime, 8, "LAST_CHANGED");
                updateCommand.Parameters.Add(USER_ID_PARAM, SqlDbType.Int, 4, "USER_ID");
			} else {
                DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}


		/// <summary>
		/// The picture is sent as an Image (binary) parameter; UpdateEmployeeImage supplies the
		/// bytes.
		/// </summary>
		private SqlCommand getEmpImgUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommandEmpImg == null) {
				updateCommandEmpImg = new SqlCommand("[UpdateEmployeeImage]");
				updateCommandEmpImg.CommandType = CommandType.StoredProcedure;				
				// parameters:
				updateCommandEmpImg.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				updateCommandEmpImg.Parameters.Add(EMPLOYEE_IMG_PARAM, SqlDbType.Image);				
			} else {
                DataAccessHelper.CleanCommandParameters(updateCommandEmpImg);
			}

			updateCommandEmpImg.Connection = conn;
			updateCommandEmpImg.Transaction = trans;
			return updateCommandEmpImg;
		}

		/// <summary>
		/// The memo is sent as NVarChar(2048), the same size the select command reads it back with.
		/// </summary>
		private SqlCommand getEmpMemoUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommandEmpMemo == null) {
				updateCommandEmpMemo = new SqlCommand("[UpdateEmployeeMemo]");
				updateCommandEmpMemo.CommandType = CommandType.StoredProcedure;	
				// parameters:
				updateCommandEmpMemo.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int);
				updateCommandEmpMemo.Parameters.Add(MEMO_PARAM, SqlDbType.NVarChar, 2048);				
			} else {
                DataAccessHelper.CleanCommandParameters(updateCommandEmpMemo);
			}
			updateCommandEmpMemo.Connection = conn;
			updateCommandEmpMemo.Transaction = trans;
			return updateCommandEmpMemo;
		}

		/// <summary>
		/// The delete command is bound to EMPLOYEE_ID for adapter-driven deletes, and
		/// DeleteEmployees also executes it directly after setting the value by hand.
		/// </summary>
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
			if (deleteCommand == null) {
				deleteCommand = new SqlCommand("[DeleteEmployees]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// parameters:
				deleteCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");			
			} else {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		

		/// <summary>
		/// Fill opens the closed connection itself and closes it afterwards, which is why these
		/// fill methods never call Open.
		/// </summary>
		public Employees GetEmployees() {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			Employees employees = new Employees();
			dataAdapter.Fill(employees);
			return employees;
		}

		/// <summary>
		/// Runs the parameterless internal-employee procedure into a new Employees set.
		/// </summary>
		public Employees GetInternalEmployees() {
			dataAdapter.SelectCommand = getSelectInternalCommand(conn);
			Employees employees = new Employees();
			dataAdapter.Fill(employees);
			return employees;
		}

		/// <summary>
		/// Only the ID parameter is set; the remaining select parameters are left as the cached
		/// command holds them after cleaning.
		/// </summary>
		public Employees GetEmployees(int employee_id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employee_id;
			Employees employees = new Employees();
			dataAdapter.Fill(employees);
			return employees;
		}

        /// <summary>
        /// Fills a plain DataTable rather than an Employees set, then wraps each row in an
        /// EmployeeRecord; an ID with no matching row simply produces no record.
        /// </summary>
        public IList<EmployeeRecord> GetEmployeesRecs(IList<int> employeeIDs)
        {
            dataAdapter.SelectCommand = getSelectListCommand(conn, employeeIDs);

            DataTable dataTable = new DataTable();

            dataAdapter.Fill(dataTable);

            IList<EmployeeRecord> employeeRecords = new List<EmployeeRecord>();

            // Record order follows the row order SQL Server returns, which the query does not fix,
            // so it need not match the order of employeeIDs.
            foreach (DataRow row in dataTable.Rows)
            {
                employeeRecords.Add(new EmployeeRecord(row));
            }

            return employeeRecords;
        }

		/// <summary>
		/// The plan check is always switched on here, while checkRegPlan decides the registration
		/// check, and the dates bound the period passed to the procedure.
		/// </summary>
		public Employees GetDepartmentPlanEmployees(int departmentID, DateTime startDate, DateTime endDate, bool checkRegPlan) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			dataAdapter.SelectCommand.Parameters[CHECK_PLAN_PARAM].Value = true;
			dataAdapter.SelectCommand.Parameters[CHECK_REGS_PARAM].Value = checkRegPlan;
			dataAdapter.SelectCommand.Parameters[DATE_FROM_PARAM].Value = startDate;
			dataAdapter.SelectCommand.Parameters[DATE_TO_PARAM].Value = endDate;
			Employees employees = new Employees();
			dataAdapter.Fill(employees);
			return employees;
		}

		/// <summary>
		/// Sets only the department, so the procedure gets no plan check or date range from this
		/// call.
		/// </summary>
		public Employees GetDepartmentEmployees(int departmentID) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
			Employees employees = new Employees();
			dataAdapter.Fill(employees);
			return employees;
		}

		/// <summary>
		/// ExecuteScalar yields the first column of the first row, or null when the procedure
		/// returns no row; either value is handed to DataHelper.ImageFromBytes.
		/// </summary>
		public Image GetEmployeeImage(int employeeID) {		
			SqlCommand selectCmd = getEmpImgSelectCommand(conn);
			selectCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;

			object image = null;
			try { 
				conn.Open();
				image = selectCmd.ExecuteScalar();
			}
			finally {
				conn.Close();
			}			
	
			// Conversion runs after the connection is closed, since it only needs the bytes
			// already read.
			return DataHelper.ImageFromBytes(image);
		}

		/// <summary>
		/// Reads the memo from the output parameter after ExecuteNonQuery; the finally block closes
		/// the connection even though the return is inside the try.
		/// </summary>
		public string GetEmployeeMemo(int employeeID) {		
			SqlCommand selectCmd = getEmpMemoSelectCommand(conn);
			selectCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;

			try { 
				conn.Open();
				selectCmd.ExecuteNonQuery();
				// A NULL memo arrives as DBNull.Value, whose ToString() is the empty string, so
				// callers get "" rather than null.
				return selectCmd.Parameters[MEMO_PARAM].Value.ToString(); 
				
			}
			finally {
				conn.Close();
			}						
		}

		/// <summary>
		/// Runs the batch update on the instance's own connection with no transaction.
		/// </summary>
		public void UpdateEmployees(Employees employees) {
			UpdateEmployees(employees, null);
		}

		/// <summary>
		/// All three row commands are bound to the same connection and transaction before the
		/// adapter applies the set's inserted, modified and deleted rows.
		/// </summary>
		public void UpdateEmployees(Employees employees, SqlTransaction trans) {
			// With a transaction, its connection is used, so the commands join the caller's unit
			// of work; without one the instance connection is used.
			SqlConnection sqlConnection = (trans == null) ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(sqlConnection, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(sqlConnection, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(sqlConnection, trans);   
            
            // The actual adapter update is delegated to DataHelper.UpdateSafely.
            DataHelper.UpdateSafely(dataAdapter, employees); 
		}
		
		/// <summary>
		/// Writes the picture on the instance's own connection outside any transaction.
		/// </summary>
		public void UpdateEmployeeImage(int employeeID, Image employeeImage) {
			UpdateEmployeeImage(employeeID, employeeImage, null);
		}

		public void UpdateEmployeeImage(int employeeID, Image employeeImage, SqlTransaction trans) {
			// As in the memo update, a transaction passed in supplies its own connection, which
			// belongs to the caller and stays open.
			SqlConnection sqlConnection = (trans == null) ? conn : trans.Connection;
			SqlCommand updateCmd = getEmpImgUpdateCommand(sqlConnection, trans);
			// The cached command is reused, so both parameters are set on every call.
			updateCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			// Update the picture if picture exists
			updateCmd.Parameters[EMPLOYEE_IMG_PARAM].Value = DataHelper.ImageToBytes(employeeImage, System.DBNull.Value);									
			
			// The connection is opened only when no transaction was given; a transaction's
			// connection is already open and must stay open for its owner.
			try {
				if (trans == null) {
					sqlConnection.Open();
				}
				updateCmd.ExecuteNonQuery();				
			} finally {
				if (trans == null) {
					sqlConnection.Close();
				}
			}
		}

		/// <summary>
		/// Writes the memo on the instance's own connection outside any transaction.
		/// </summary>
		public void UpdateEmployeeMemo(int employeeID, string memo) {
			UpdateEmployeeMemo(employeeID, memo, null);
		}

		/// <summary>
		/// Follows the same open-only-without-transaction rule as the image update.
		/// </summary>
		public void UpdateEmployeeMemo(int employeeID, string memo, SqlTransaction trans) {
			SqlConnection sqlConnection = (trans == null) ? conn : trans.Connection;
			SqlCommand updateCmd = getEmpMemoUpdateCommand(sqlConnection, trans);
			updateCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			// The memo string is assigned as is.
			updateCmd.Parameters[MEMO_PARAM].Value = memo;			
			
			try {
				if (trans == null) {
					sqlConnection.Open();
				}				
				updateCmd.ExecuteNonQuery();				
			} finally {
				if (trans == null) {
					sqlConnection.Close();
				}
			}
		}

		/// <summary>
		/// Deletes a single employee directly, without the adapter or a transaction.
		/// </summary>
		public void DeleteEmployees(int employee_id) {
			SqlCommand deleteCmd = getDeleteCommand(conn, null);
			// Setting Value by hand bypasses the EMPLOYEE_ID source column, which only matters
			// when the adapter drives the command.
			deleteCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employee_id;
		
			try {
				conn.Open();
				deleteCmd.ExecuteNonQuery();				
			} finally { 
				conn.Close();
			}
		}

		/// <summary>
		/// Sets only the ID input of the shared check command; card ID and salary number are left
		/// as the helper leaves them.
		/// </summary>
		public bool CheckEmployeeExists(int employeeID) {			
			SqlCommand cmd = getCheckEmplCommand(conn);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
						
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				// The output bit is unboxed straight to bool, so a NULL output would make the cast
				// throw InvalidCastException.
				return (bool)cmd.Parameters[EXISTS_PARAM].Value;						
			} finally { 
				conn.Close();
			}
		}
		
		/// <summary>
		/// Same check command as CheckEmployeeExists, with the card ID as the only input set.
		/// </summary>
		public bool CheckEmployeeWithCardIDExists(String cardID) {		
			SqlCommand cmd = getCheckEmplCommand(conn);
			cmd.Parameters[CARD_ID_PARAM].Value = cardID;
			
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				return (bool)cmd.Parameters[EXISTS_PARAM].Value;				
			} finally { 
				conn.Close();
			}
		}

		/// <summary>
		/// Same check command again, keyed on the salary number instead.
		/// </summary>
		public bool CheckEmployeeWithSalaryNrExists(string salaryNr) {		
			SqlCommand cmd = getCheckEmplCommand(conn);
			cmd.Parameters[SALARY_NR_PARAM].Value = salaryNr;
			
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				return (bool)cmd.Parameters[EXISTS_PARAM].Value;				
			} finally { 
				conn.Close();
			}
		}

		/// <summary>
		/// Returns the raw output value as object, so callers receive DBNull.Value when the
		/// procedure reports no birth date and must test for it before casting to DateTime.
		/// </summary>
		public object GetEmployeeBirthDate(int employeeID) {			
			SqlCommand cmd = getEmpBirthDateSelectCommand(conn);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				return cmd.Parameters[BIRTH_DATE_PARAM].Value;				
			} finally {
				conn.Close();
			}						
		}

		/// <summary>
		/// Returns the raw output value, a string or DBNull.Value.
		/// </summary>
		public object GetEmployeeGiro(int employeeID) {			
			SqlCommand cmd = getEmpGiroSelectCommand(conn);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
						
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				return cmd.Parameters[GIRO_PARAM].Value;				
			} finally {
				conn.Close();
			}						
		}

		/// <summary>
		/// Returns the raw municipality output, an int or DBNull.Value.
		/// </summary>
		public object GetEmployeeRegion(int employeeID) {			
			SqlCommand cmd = getEmpRegionSelectCommand(conn);
			cmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				return cmd.Parameters[MUNICIPALITY_ID_PARAM].Value;				
			} finally {
				conn.Close();
			}						
		}

		/// <summary>
		/// The card ID from the Int output parameter is unboxed to int; a NULL output would throw
		/// on the cast.
		/// </summary>
		public int GetEmployeeFreeCardID() {
			SqlCommand cmd = getEmpFreeCardIDSelectCommand(conn);			
		
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
                return (int)cmd.Parameters[CARD_ID_PARAM].Value;
			} finally {
				conn.Close();
			}
		}		
  
		/// <summary>
		/// Static and independent of any instance: it opens its own connection from the given
		/// string instead of Configuration.ConnectionString.
		/// </summary>
		public static int CountEmployees(string connectionString) {
			SqlConnection conn = new SqlConnection(connectionString);
			SqlCommand cmd = new SqlCommand("SELECT Count(*) FROM EMPLOYEES", conn);				
			
			try {
				conn.Open();
				// COUNT(*) returns an int in SQL Server, so the boxed result unboxes directly to
				// int.
				return (int)cmd.ExecuteScalar();
			} finally {
				conn.Close();
			}
		}

		public DataTable FindCountryEmployeeNames(string countryCode) {
			String selectSql = String.Format("SELECT {0} + ' ' + {1} as {2} " + 
				"FROM {3} " +
				"WHERE {4} = {5}"				
				, "FIRST_NAME", "LAST_NAME"
                , "FULL_NAME", "EMPLOYEES"
				, "COUNTRY_CODE", COUNTRY_CODE_PARAM
				);
				
			dataAdapter.SelectCommand = new SqlCommand(selectSql, conn);			
			// A null code becomes DBNull.Value, and comparing with = NULL matches no row under the
			// default ANSI_NULLS setting, so the table comes back empty; a NULL first or last name
			// likewise makes that row's FULL_NAME NULL.
			dataAdapter.SelectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar).Value = (object)countryCode ?? DBNull.Value;
			DataTable dataTable = new DataTable();
			dataAdapter.Fill(dataTable);
			return dataTable;
		}
		
		/// <summary>
		/// Same name query, but the country filter is on the employee's address rows joined by
		/// EMPLOYEE_ID.
		/// </summary>
		public DataTable FindCountryAddressEmployeeNames(string countryCode) {
			// An employee with two addresses in the given country yields two rows, since the join
			// is not deduplicated.
			String selectSql = String.Format("SELECT {0} + ' ' + {1} as {2} " + 
				"FROM {3} a, {4} b " +
				"WHERE a.{5} = b.{6} AND b.{7} = {8}"				
				, "FIRST_NAME", "LAST_NAME"
                , "FULL_NAME", "EMPLOYEES", "EMPLOYEE_ADDRESSES"
				, "EMPLOYEE_ID", "EMPLOYEE_ID"
				, "COUNTRY_CODE", COUNTRY_CODE_PARAM
				);
			
			dataAdapter.SelectCommand = new SqlCommand(selectSql, conn);			
			dataAdapter.SelectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar).Value = (object)countryCode ?? DBNull.Value;
			DataTable dataTable = new DataTable();
			dataAdapter.Fill(dataTable);
			return dataTable;
		}

		/// <summary>
		/// Reads the search text from the second column (index 1) of the procedure's first row.
		/// </summary>
		public string GetEmployeeSearchText(int employeeID) {			
			SqlCommand selectCmd = getSelectEmployeeSearchTextCommand(conn, null);
			selectCmd.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;

			try {				
				conn.Open();
				// SingleRow tells the provider only the first row is wanted.
				SqlDataReader reader = selectCmd.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.Read()) {
					// GetString throws on a database NULL, so a row whose search-text column is
					// NULL does not return null here.
					String searchText = reader.GetString(1);
					reader.Close();
					reader.Dispose();
					return searchText;
				}			
				// No matching row gives null; the finally block still closes the connection.
				return null; 				
			} finally { 
				conn.Close();				
			}

		}

	}
}
