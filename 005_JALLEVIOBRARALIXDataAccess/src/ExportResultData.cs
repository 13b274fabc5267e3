/*
 * Reads and writes export result rows through stored procedures over one shared SqlConnection,
 * using commands that are built on first use and cached in fields. Each private getter creates its
 * command's parameter list once and, on later calls, passes the cached command to
 * DataAccessHelper.CleanCommandParameters, then attaches the connection and, for write commands,
 * the transaction. Reads either fill an ExportResults object through the shared SqlDataAdapter or
 * turn a SqlDataReader into Hashtables used as sets. Writes push an ExportResults object through
 * the adapter's insert, update and delete commands. The instance can also raise RowUpdated once
 * for each written row. Every public method reuses the same connection, commands and adapter, so
 * two calls running at the same time on one instance would share parameter values and connection
 * state.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Data access for export results.
	/// </summary>
	public class ExportResultData
	{ 
        #region Stored procedure related definitions.  

        // When modifying the stored procedure, don't forget to update these definitions as well!
        public const String RESULT_ID_PARAM					= "@RESULT_ID";
        /// <summary>
        /// Each name serves twice: once when a parameter is added to a command and once when its
        /// value is set through the parameters indexer. Setting a value through a name that was
        /// never added throws, so a name and its Add call must change together.
        /// </summary>
        public const String EMPLOYEE_ID_PARAM				= "@EMPLOYEE_ID";
        /// <summary>
        /// Takes a list of employee ids as a single string. Its format is whatever the
        /// GetExportedEmployeeDatesMultipleEmpl procedure and DataAccessHelper.SplitIDList agree
        /// on.
        /// </summary>
        public const String EMPLOYEE_IDS_PARAM				= "@EMPLOYEE_IDS";
        public const String EMPLOYEE_NAME_PARAM				= "@EMPLOYEE_NAME";
        public const String COUNTRY_CODE_PARAM				= "@COUNTRY_CODE";
        public const String DEP_ID_PARAM					= "@DEP_ID";
        public const String DEP_EXPORT_ID_PARAM				= "@DEP_EXPORT_ID";
        public const String DEP_NAME_PARAM					= "@DEP_NAME";
        public const String SALARY_PERIOD_PARAM				= "@SALARY_PERIOD";
        public const String DATE_PARAM						= "@DATE";
        public const String IS_HOLIDAY_PARAM				= "@IS_HOLIDAY";
        public const String AGREED_PARAM					= "@AGREED";
        public const String AGREED_MINUTES_PARAM			= "@AGREED_MINUTES";
        public const String PLANNED_PARAM					= "@PLANNED";
        public const String PLANNED_MINUTES_PARAM			= "@PLANNED_MINUTES";
        public const String REGISTERED_PARAM				= "@REGISTERED";
        public const String REGISTERED_MINUTES_PARAM		= "@REGISTERED_MINUTES";
        public const String PAY_FOR_PARAM					= "@PAY_FOR";
        public const String PAYED_PARAM						= "@PAYED";
        public const String PAY_MINUTES_PARAM				= "@PAY_MINUTES";
        public const String PAY_SUM_PARAM					= "@PAY_SUM";
        public const String STAT_PAY_SUM_PARAM				= "@STAT_PAY_SUM";
        public const String PAY_CURRENCY_PARAM				= "@PAY_CURRENCY";
        public const String IS_CORRECTION_PARAM	            = "@IS_CORRECTION";
        public const String STATS_ONLY_PARAM				= "@STATS_ONLY";
        public const String EXPORTED_DATE_PARAM	            = "@EXPORTED_DATE";
        public const String EXPORTED_BY_PARAM				= "@EXPORTED_BY";
        /// <summary>
        /// Passed through unchanged from the caller of DeleteExportResultsMultiple. This class
        /// never builds or parses this value.
        /// </summary>
        public const String PARAMETERS_PARAM				= "@PARAMETERS";
        public const String START_DATE_PARAM				= "@START_DATE";
        public const String END_DATE_PARAM					= "@END_DATE";
        public const String INCLUDE_CORRECTIONS_PARAM		= "@INCLUDE_CORRECTIONS";
        public const String INCLUDE_STATS_ONLY_PARAM		= "@INCLUDE_STATS_ONLY";
        public const String EMPLOYEE_ID_STRING_PARAM		= "@EMPLOYEE_ID_STRING";
        /// <summary>
        /// Output-only bit. The check procedure writes its answer here.
        /// </summary>
        public const String EXPORTED_PARAM				    = "@EXPORTED";
        
        #endregion
        #region Data Members

        /// <summary>
        /// Backing delegate for RowUpdated. It is null while nobody is subscribed, and
        /// dataAdapter_RowUpdated relies on that to decide whether to throw.
        /// </summary>
        RowUpdatedEvent RowUpdatedEventHandler=null;

        /// <summary>
        /// Explicit accessors change the backing delegate without a lock. Adding or removing a
        /// handler is therefore atomic, even when another thread is subscribing at the same moment.
        /// </summary>
        public event RowUpdatedEvent RowUpdated
        {
            add
            {
                // These three locals hold a compare-and-swap retry: the value read, the value
                // built from it, and the value actually found at swap time.
                RowUpdatedEvent oldHandler;
                RowUpdatedEvent assumedOldHandler;
                RowUpdatedEvent newHandler;
                do
                {
                    // A fresh copy of the field is read on every pass, so a retry builds on
                    // whatever another thread stored meanwhile.
                    oldHandler = RowUpdatedEventHandler;
                    // Delegate.Combine with a null oldHandler returns value itself. For example,
                    // the first subscriber simply becomes the field's value.
                    newHandler= (RowUpdatedEvent) Delegate.Combine(oldHandler, value);
                    // CompareExchange stores newHandler only if the field still equals oldHandler,
                    // and it returns the value that was there. A different return value means
                    // another thread got in between, so the loop retries and no subscription is
                    // lost.
                    assumedOldHandler = System.Threading.Interlocked.CompareExchange(ref RowUpdatedEventHandler, newHandler, oldHandler);
                } while (assumedOldHandler != oldHandler);
            }

            remove
            {
                // Same retry scheme as add, built around Delegate.Remove instead.
                RowUpdatedEvent oldHandler;
                RowUpdatedEvent assumedOldHandler;
                RowUpdatedEvent newHandler;
                do
                {
                    oldHandler = RowUpdatedEventHandler;
                    // Delegate.Remove returns oldHandler unchanged when value was never added. It
                    // returns null when value was the only handler, which switches
                    // dataAdapter_RowUpdated back to its throwing branch.
                    newHandler= (RowUpdatedEvent) Delegate.Remove(oldHandler, value);
                    // Only succeeds if no other thread changed the field since it was read on this
                    // pass. Otherwise the loop reads it again.
                    assumedOldHandler = System.Threading.Interlocked.CompareExchange(ref RowUpdatedEventHandler, newHandler, oldHandler);
                } while (assumedOldHandler != oldHandler);
            }
        }

        // conn and sqlCommand is shared by all the methods
        SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
        /// <summary>
        /// Every cached command below stays null until its getter first runs. After that it lives
        /// for the lifetime of the instance.
        /// </summary>
        SqlCommand selectCommand;
        SqlCommand selectExportedEmployeesCommand;
        SqlCommand selectExportedEmployeesDepsCommand;
        SqlCommand selectExportedEmployeeDatesCommand;
        SqlCommand selectMultipleExportedEmployeeDatesCommand;
        SqlCommand checkEmployeeDatesExportedCommand;
        SqlCommand insertCommand;
		SqlCommand	updateCommand;
		SqlCommand	deleteCommand;
        SqlCommand  deleteMultipleCommand;
        SqlCommand unlockMultipleEmployeesCommand;

        // dataAdapter is also shared
        SqlDataAdapter dataAdapter;

        #endregion
        #region Constructors
        /// <summary>
        /// With notifyUpdates set to true, a RowUpdated subscriber must be attached before any
        /// update that writes rows. Otherwise dataAdapter_RowUpdated throws while the rows are
        /// being written.
        /// </summary>
        public ExportResultData(bool notifyUpdates)
        {
            // Create a DataAdapter with explicitly set mappings for tables and columns
            dataAdapter = new SqlDataAdapter();
            // The adapter calls its first result set "Table" by default. This mapping sends filled
            // rows to EXPORT_RESULTS and has updates read them from there.
            dataAdapter.TableMappings.Add("Table", "EXPORT_RESULTS");

            if (notifyUpdates)
            {
                // This is the only place the handler gets attached. With notifyUpdates set to
                // false, writes raise no RowUpdated at all.
                dataAdapter.RowUpdated +=new SqlRowUpdatedEventHandler(dataAdapter_RowUpdated);
            }
        }
        #endregion
        #region Command Creation
        /// <summary>
        /// Prepares the select command just once.
        /// </summary>
        /// <param name="conn"></param>
		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			// The parameter list is built only on the first call. The indexer lookups in
			// GetExportResults depend on exactly these five names.
			if (selectCommand == null) 
			{
                selectCommand = new SqlCommand("[GetExportResults]");
				selectCommand.CommandType = CommandType.StoredProcedure;
                selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM     , SqlDbType.Int, 4);
                selectCommand.Parameters.Add(START_DATE_PARAM	   , SqlDbType.DateTime, 8);
                selectCommand.Parameters.Add(END_DATE_PARAM	       , SqlDbType.DateTime, 8);
                selectCommand.Parameters.Add(INCLUDE_CORRECTIONS_PARAM , SqlDbType.Bit, 1);
                selectCommand.Parameters.Add(INCLUDE_STATS_ONLY_PARAM  , SqlDbType.Bit, 1);
			}
            else
            {
                // On reuse the parameter objects are kept and handed to the helper, not rebuilt.
                DataAccessHelper.CleanCommandParameters(selectCommand);
            }

			// The connection is assigned on every call, not just at creation.
			selectCommand.Connection  = conn;
			return selectCommand;
		}
    

        /// <summary>
        /// Prepares the select command for getting exported employees just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getSelectExportedEmployeesCommand(SqlConnection conn) 
		{
			if (selectExportedEmployeesCommand == null) 
			{
                selectExportedEmployeesCommand = new SqlCommand("[GetExportedEmployees]");
				selectExportedEmployeesCommand.CommandType = CommandType.StoredProcedure;
                // Salary period names are bound as NVarChar with a size of 150.
                selectExportedEmployeesCommand.Parameters.Add(SALARY_PERIOD_PARAM     , SqlDbType.NVarChar, 150);
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(selectExportedEmployeesCommand);
            }

			selectExportedEmployeesCommand.Connection  = conn;
			return selectExportedEmployeesCommand;
		}

        /// <summary>
        /// Prepares the select command for getting exported employees' salary dependencies just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getSelectExportedEmployeesDepsCommand(SqlConnection conn) 
		{
			if (selectExportedEmployeesDepsCommand == null) 
			{
                selectExportedEmployeesDepsCommand = new SqlCommand("[GetExportedEmployeesDeps]");
				selectExportedEmployeesDepsCommand.CommandType = CommandType.StoredProcedure;
                // Same single parameter as the exported-employees query. Only the procedure and
                // the shape of its result set differ.
                selectExportedEmployeesDepsCommand.Parameters.Add(SALARY_PERIOD_PARAM     , SqlDbType.NVarChar, 150);
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(selectExportedEmployeesDepsCommand);
            }

			selectExportedEmployeesDepsCommand.Connection  = conn;
			return selectExportedEmployeesDepsCommand;
		}

        /// <summary>
        /// Prepares the select command for getting exported employee dates just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getSelectExportedEmployeeDatesCommand(SqlConnection conn) 
		{
			if (selectExportedEmployeeDatesCommand == null) 
			{
                selectExportedEmployeeDatesCommand = new SqlCommand("[GetExportedEmployeeDates]");
				selectExportedEmployeeDatesCommand.CommandType = CommandType.StoredProcedure;
                // The single-employee counterpart of the multi-employee dates query that follows.
                selectExportedEmployeeDatesCommand.Parameters.Add(EMPLOYEE_ID_PARAM     , SqlDbType.Int, 4);
                selectExportedEmployeeDatesCommand.Parameters.Add(START_DATE_PARAM	    , SqlDbType.DateTime, 8);
                selectExportedEmployeeDatesCommand.Parameters.Add(END_DATE_PARAM	    , SqlDbType.DateTime, 8);

			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(selectExportedEmployeeDatesCommand);
            }

			selectExportedEmployeeDatesCommand.Connection  = conn;
			return selectExportedEmployeeDatesCommand;
		}

        /// <summary>
        /// Prepares the select command for getting exported employee dates just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getMultipleSelectExportedEmployeeDatesCommand(SqlConnection conn) 
		{
			if (selectMultipleExportedEmployeeDatesCommand == null) 
			{
                selectMultipleExportedEmployeeDatesCommand = new SqlCommand("[GetExportedEmployeeDatesMultipleEmpl]");
				selectMultipleExportedEmployeeDatesCommand.CommandType = CommandType.StoredProcedure;
                // Its Size of 4000 is also read back by GetExportedEmployeeDatesMultipleEmpl as
                // the chunk length for SplitIDList. Changing it here changes how the id list is
                // split.
                selectMultipleExportedEmployeeDatesCommand.Parameters.Add(EMPLOYEE_IDS_PARAM     , SqlDbType.NVarChar, 4000);
                selectMultipleExportedEmployeeDatesCommand.Parameters.Add(START_DATE_PARAM	    , SqlDbType.DateTime, 8);
                selectMultipleExportedEmployeeDatesCommand.Parameters.Add(END_DATE_PARAM	    , SqlDbType.DateTime, 8);

			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(selectMultipleExportedEmployeeDatesCommand);
            }

			selectMultipleExportedEmployeeDatesCommand.Connection  = conn;
			return selectMultipleExportedEmployeeDatesCommand;
		}

        /// <summary>
        /// Builds the command that answers, through an output parameter rather than a result set,
        /// whether any date in a range has been exported for one employee.
        /// </summary>
        private SqlCommand getCheckExportedEmployeeDatesCommand(SqlConnection conn) 
		{
			if (checkEmployeeDatesExportedCommand == null) 
			{
                checkEmployeeDatesExportedCommand = new SqlCommand("[CheckEmployeeDatesExported]");
				checkEmployeeDatesExportedCommand.CommandType = CommandType.StoredProcedure;
                checkEmployeeDatesExportedCommand.Parameters.Add(EMPLOYEE_ID_PARAM      , SqlDbType.Int, 4);
                checkEmployeeDatesExportedCommand.Parameters.Add(START_DATE_PARAM	   , SqlDbType.DateTime, 8);
                checkEmployeeDatesExportedCommand.Parameters.Add(END_DATE_PARAM	       , SqlDbType.DateTime, 8);
                // Marked Output so the procedure's value is readable from the parameter after
                // ExecuteNonQuery. CheckEmployeeDatesExported reads it from there.
                checkEmployeeDatesExportedCommand.Parameters.Add(EXPORTED_PARAM        , SqlDbType.Bit, 1).Direction = ParameterDirection.Output;
			}
            else 
            {
                // The output parameter survives the reset because the parameter objects themselves
                // are kept.
                DataAccessHelper.CleanCommandParameters(checkEmployeeDatesExportedCommand);
            }

			// Read commands get no transaction. They always run on the connection passed in, which
			// for callers in this class is the shared conn.
			checkEmployeeDatesExportedCommand.Connection  = conn;
			return checkEmployeeDatesExportedCommand;
		}
     
        /// <summary>
        /// Prepares the insert command just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
                insertCommand = new SqlCommand("[InsertExportResults]");
				insertCommand.CommandType = CommandType.StoredProcedure;
                // The new RESULT_ID comes back through this output parameter. When
                // UpdatedRowSource includes output parameters, the adapter writes it into the
                // inserted row's RESULT_ID column.
                insertCommand.Parameters.Add(RESULT_ID_PARAM            , SqlDbType.Int, 4, "RESULT_ID").Direction = ParameterDirection.Output;
                // Each parameter names a source column, so the adapter copies that column's value
                // from every row it inserts. The column names must match the EXPORT_RESULTS table.
                insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM      , SqlDbType.Int, 4, "EMPLOYEE_ID");
                insertCommand.Parameters.Add(EMPLOYEE_NAME_PARAM      , SqlDbType.NVarChar, 50, "EMPLOYEE_NAME");
                insertCommand.Parameters.Add(COUNTRY_CODE_PARAM     , SqlDbType.NVarChar, 2, "COUNTRY_CODE");
                insertCommand.Parameters.Add(DEP_ID_PARAM           , SqlDbType.Int, 4, "DEP_ID");
                insertCommand.Parameters.Add(DEP_EXPORT_ID_PARAM     , SqlDbType.NVarChar, 20, "DEP_EXPORT_ID");
                insertCommand.Parameters.Add(DEP_NAME_PARAM           , SqlDbType.NVarChar, 100, "DEP_NAME");
                insertCommand.Parameters.Add(SALARY_PERIOD_PARAM       , SqlDbType.NVarChar, 150, "SALARY_PERIOD");
                insertCommand.Parameters.Add(DATE_PARAM             , SqlDbType.DateTime, 8, "DATE");
                insertCommand.Parameters.Add(IS_HOLIDAY_PARAM       , SqlDbType.Bit, 1, "IS_HOLIDAY");
                insertCommand.Parameters.Add(AGREED_PARAM           , SqlDbType.NVarChar, 150, "AGREED");
                insertCommand.Parameters.Add(AGREED_MINUTES_PARAM   , SqlDbType.Int, 4, "AGREED_MINUTES");
                insertCommand.Parameters.Add(PLANNED_PARAM          , SqlDbType.NVarChar, 150, "PLANNED");
                insertCommand.Parameters.Add(PLANNED_MINUTES_PARAM  , SqlDbType.Int, 4, "PLANNED_MINUTES");
                insertCommand.Parameters.Add(REGISTERED_PARAM       , SqlDbType.NVarChar, 150, "REGISTERED");
                insertCommand.Parameters.Add(REGISTERED_MINUTES_PARAM       , SqlDbType.Int, 4, "REGISTERED_MINUTES");
                insertCommand.Parameters.Add(PAY_FOR_PARAM          , SqlDbType.NVarChar, 10, "PAY_FOR");
                insertCommand.Parameters.Add(PAYED_PARAM            , SqlDbType.NVarChar, 150, "PAYED");
                insertCommand.Parameters.Add(PAY_MINUTES_PARAM      , SqlDbType.Int, 4, "PAY_MINUTES");
                insertCommand.Parameters.Add(PAY_SUM_PARAM          , SqlDbType.Decimal, 9, "PAY_SUM");
                insertCommand.Parameters.Add(STAT_PAY_SUM_PARAM     , SqlDbType.Decimal, 9, "STAT_PAY_SUM");
                insertCommand.Parameters.Add(PAY_CURRENCY_PARAM     , SqlDbType.NVarChar, 10, "PAY_CURRENCY");
                insertCommand.Parameters.Add(IS_CORRECTION_PARAM    , SqlDbType.Bit, 1, "IS_CORRECTION");
                insertCommand.Parameters.Add(STATS_ONLY_PARAM       , SqlDbType.Bit, 1, "STATS_ONLY");
                insertCommand.Parameters.Add(EXPORTED_DATE_PARAM    , SqlDbType.DateTime, 8, "EXPORTED_DATE");
                insertCommand.Parameters.Add(EXPORTED_BY_PARAM      , SqlDbType.NVarChar, 50, "EXPORTED_BY");

			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(insertCommand);
            }

			insertCommand.Connection  = conn;
			// Setting the transaction on every call matters because the same cached command may
			// run inside a transaction on one call and without one (null) on the next.
			insertCommand.Transaction = trans;
			return insertCommand;
		}
        

        /// <summary>
        /// Prepares the update command just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
                updateCommand = new SqlCommand("[UpdateExportResults]");
				updateCommand.CommandType = CommandType.StoredProcedure;
                // Taking the key from the row's Original version identifies the database row by
                // the RESULT_ID it was loaded with, even if the in-memory key was changed.
                updateCommand.Parameters.Add(RESULT_ID_PARAM           , SqlDbType.Int, 4, "RESULT_ID").SourceVersion = DataRowVersion.Original;
                // The remaining parameters mirror the insert command and carry the row's current
                // values.
                updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM      , SqlDbType.Int, 4, "EMPLOYEE_ID");
                updateCommand.Parameters.Add(EMPLOYEE_NAME_PARAM      , SqlDbType.NVarChar, 50, "EMPLOYEE_NAME");
                updateCommand.Parameters.Add(COUNTRY_CODE_PARAM     , SqlDbType.NVarChar, 2, "COUNTRY_CODE");
                updateCommand.Parameters.Add(DEP_ID_PARAM           , SqlDbType.Int, 4, "DEP_ID");
                updateCommand.Parameters.Add(DEP_EXPORT_ID_PARAM     , SqlDbType.NVarChar, 20, "DEP_EXPORT_ID");
                updateCommand.Parameters.Add(DEP_NAME_PARAM           , SqlDbType.NVarChar, 100, "DEP_NAME");
                updateCommand.Parameters.Add(SALARY_PERIOD_PARAM       , SqlDbType.NVarChar, 150, "SALARY_PERIOD");
                updateCommand.Parameters.Add(DATE_PARAM             , SqlDbType.DateTime, 8, "DATE");
                updateCommand.Parameters.Add(IS_HOLIDAY_PARAM       , SqlDbType.Bit, 1, "IS_HOLIDAY");
                updateCommand.Parameters.Add(AGREED_PARAM           , SqlDbType.NVarChar, 150, "AGREED");
                updateCommand.Parameters.Add(AGREED_MINUTES_PARAM   , SqlDbType.Int, 4, "AGREED_MINUTES");
                updateCommand.Parameters.Add(PLANNED_PARAM          , SqlDbType.NVarChar, 150, "PLANNED");
                updateCommand.Parameters.Add(PLANNED_MINUTES_PARAM  , SqlDbType.Int, 4, "PLANNED_MINUTES");
                updateCommand.Parameters.Add(REGISTERED_PARAM       , SqlDbType.NVarChar, 150, "REGISTERED");
                updateCommand.Parameters.Add(REGISTERED_MINUTES_PARAM       , SqlDbType.Int, 4, "REGISTERED_MINUTES");
                updateCommand.Parameters.Add(PAY_FOR_PARAM          , SqlDbType.NVarChar, 10, "PAY_FOR");
                updateCommand.Parameters.Add(PAYED_PARAM            , SqlDbType.NVarChar, 150, "PAYED");
                updateCommand.Parameters.Add(PAY_MINUTES_PARAM      , SqlDbType.Int, 4, "PAY_MINUTES");
                updateCommand.Parameters.Add(PAY_SUM_PARAM          , SqlDbType.Decimal, 9, "PAY_SUM");
                updateCommand.Parameters.Add(STAT_PAY_SUM_PARAM     , SqlDbType.Decimal, 9, "STAT_PAY_SUM");
                updateCommand.Parameters.Add(PAY_CURRENCY_PARAM     , SqlDbType.NVarChar, 10, "PAY_CURRENCY");
                updateCommand.Parameters.Add(IS_CORRECTION_PARAM    , SqlDbType.Bit, 1, "IS_CORRECTION");
                updateCommand.Parameters.Add(STATS_ONLY_PARAM       , SqlDbType.Bit, 1, "STATS_ONLY");
                updateCommand.Parameters.Add(EXPORTED_DATE_PARAM    , SqlDbType.DateTime, 8, "EXPORTED_DATE");
                updateCommand.Parameters.Add(EXPORTED_BY_PARAM      , SqlDbType.NVarChar, 50, "EXPORTED_BY");
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(updateCommand);
            }

			updateCommand.Connection  = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}


        /// <summary>
        /// Prepares the delete command just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (deleteCommand == null) 
			{
                deleteCommand = new SqlCommand("[DeleteExportResults]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
                // Used in two ways: by the adapter, which takes RESULT_ID from each deleted row,
                // and by DeleteExportResults, which sets the value directly.
                deleteCommand.Parameters.Add(RESULT_ID_PARAM, SqlDbType.Int, 4, "RESULT_ID");
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(deleteCommand);
            }

			deleteCommand.Connection  = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}

        /// <summary>
        /// Prepares the delete multiple command just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getDeleteMultipleCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (deleteMultipleCommand == null) 
			{
                deleteMultipleCommand = new SqlCommand("[DeleteExportResultsMultiple]");
				deleteMultipleCommand.CommandType = CommandType.StoredProcedure;
                // The only parameter that carries the caller's opaque PARAMETERS string.
                deleteMultipleCommand.Parameters.Add(PARAMETERS_PARAM     , SqlDbType.NVarChar, 4000);
                deleteMultipleCommand.Parameters.Add(START_DATE_PARAM	, SqlDbType.DateTime, 8);
                deleteMultipleCommand.Parameters.Add(END_DATE_PARAM	, SqlDbType.DateTime, 8);
                // Here SALARY_PERIOD is sized 4000, unlike the 150 used by the other commands.
                deleteMultipleCommand.Parameters.Add(SALARY_PERIOD_PARAM, SqlDbType.NVarChar, 4000);
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(deleteMultipleCommand);
            }

			deleteMultipleCommand.Connection  = conn;
			deleteMultipleCommand.Transaction = trans;
			return deleteMultipleCommand;
		}

        /// <summary>
        /// Prepares the unlock multiple employees command just once.
        /// </summary>
        /// <param name="conn"></param>
        private SqlCommand getUnlockMultipleEmployeesCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (unlockMultipleEmployeesCommand == null) 
			{
                unlockMultipleEmployeesCommand = new SqlCommand("[UnlockExportResultsMultipleEmployees]");
				unlockMultipleEmployeesCommand.CommandType = CommandType.StoredProcedure;
                // The employee list is passed as one string of at most 4000 characters. Unlike the
                // dates query, this path does not split it.
                unlockMultipleEmployeesCommand.Parameters.Add(EMPLOYEE_ID_STRING_PARAM     , SqlDbType.NVarChar, 4000);
                unlockMultipleEmployeesCommand.Parameters.Add(START_DATE_PARAM	, SqlDbType.DateTime, 8);
                unlockMultipleEmployeesCommand.Parameters.Add(END_DATE_PARAM	, SqlDbType.DateTime, 8);
			}
            else 
            {
                DataAccessHelper.CleanCommandParameters(unlockMultipleEmployeesCommand);
            }

			unlockMultipleEmployeesCommand.Connection  = conn;
			unlockMultipleEmployeesCommand.Transaction = trans;
			return unlockMultipleEmployeesCommand;
		}

      
        #endregion
        #region Get/Update Methods
        /// <summary>
        /// Gets an export results instance which contains all export results for an employee and a period of time.
        /// </summary>
        /// <param name="employeeID"></param>
        /// <returns></returns>
        public ExportResults GetExportResults(int employeeID, DateTime startDate, DateTime endDate, bool includeCorrections, bool includeStatsOnly) 
        {
            // Fill opens the shared connection itself when it is closed and closes it again
            // afterwards, so this method needs no try/finally.
            dataAdapter.SelectCommand = getSelectCommand(conn);
            dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
            dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
            dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
            dataAdapter.SelectCommand.Parameters[INCLUDE_CORRECTIONS_PARAM].Value = includeCorrections;
            dataAdapter.SelectCommand.Parameters[INCLUDE_STATS_ONLY_PARAM].Value = includeStatsOnly;
            
            // A new object is returned on every call. If the procedure returns no rows, the object
            // is simply empty.
            ExportResults exportResults = new ExportResults();
            
            // ADO.NET fills the DataTable
            dataAdapter.Fill(exportResults);
            
            return exportResults;
        }

        /// <summary>
        /// Gets a hashtable which contains employee ids that have export results
        /// </summary>
        /// <param name="salaryPeriodName"></param>
        /// <returns></returns>
        public Hashtable GetExportedEmployees(string salaryPeriodName) 
        {
           // Reuses the cached command, which is reset inside the getter, and then sets the salary
           // period.
           SqlCommand command= getSelectExportedEmployeesCommand(conn);
            command.Parameters[SALARY_PERIOD_PARAM].Value = salaryPeriodName;
       

            try
            {
                conn.Open();
                // The reader is used in a loop that has to finish before the connection is closed
                // in finally.
                SqlDataReader rdr = command.ExecuteReader();
                Hashtable employees = new Hashtable();

                while (rdr.Read())
                {
                    // The employee id is expected as an int in the first column.
                    int employeeID = rdr.GetInt32(0);
                    // The Hashtable acts as a set of employee ids, with every value null. A
                    // repeated id in the result would make Add throw an ArgumentException.
                    employees.Add(employeeID, null);
                }

                return employees;
            }
            finally
            {
                // Closing in finally frees the shared connection even when the read throws, so
                // later methods can open it again.
                conn.Close();
            }
        }


         ///<summary>
         /// Gets a hashtable which contains salary dependency keys that have export results
        /// </summary>
        /// <param name="salaryPeriodName"></param>
        /// <returns></returns>
        public Hashtable GetExportedEmployeesDeps(string salaryPeriodName) 
        {  
           SqlCommand command= getSelectExportedEmployeesDepsCommand(conn);
            command.Parameters[SALARY_PERIOD_PARAM].Value = salaryPeriodName;
       

            try
            {
                conn.Open();
                SqlDataReader rdr = command.ExecuteReader();
                Hashtable employeeDeps = new Hashtable();

                while (rdr.Read())
                {
                    // Columns are read by position: employee id first, then dependency id.
                    int employeeID = rdr.GetInt32(0);
                    int depID = rdr.GetInt32(1);

                    // The composite key joins the two ids with an underscore. For example,
                    // employee 12 with dependency 3 gives "12_3", and a lookup must build the same
                    // string.
                    employeeDeps.Add(String.Format("{0}_{1}", employeeID, depID), null);
                }

                return employeeDeps;
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Gets a hashtable which contains dates that have export results
        /// </summary>
        /// <param name="employeeIDs"></param>
        /// <returns></returns>
        public IDictionary<int,Hashtable> GetExportedEmployeeDatesMultipleEmpl(string employeeIDs, DateTime startDate, DateTime endDate) 
        {
            // The result maps an employee id to a Hashtable set of that employee's exported dates.
            IDictionary<int, Hashtable> employeesDates = new Dictionary<int, Hashtable>();

            // A null or empty list returns the empty dictionary without touching the database.
            if (employeeIDs == null || employeeIDs.Length == 0)
                return employeesDates;
            
            // The dates are set once here. Only the id chunk changes inside the loop.
            SqlCommand command= getMultipleSelectExportedEmployeeDatesCommand(conn);
            command.Parameters[START_DATE_PARAM].Value = startDate;
            command.Parameters[END_DATE_PARAM].Value = endDate;

            try
            {
                conn.Open();
                // A list longer than the parameter is read in parts.
                foreach (string ids in DataAccessHelper.SplitIDList(employeeIDs, command.Parameters[EMPLOYEE_IDS_PARAM].Size))
                {
                    // Each chunk is sent as a separate execution of the same procedure, and all of
                    // their results land in one dictionary.
                    command.Parameters[EMPLOYEE_IDS_PARAM].Value = ids;
                    // Each chunk opens its own reader on the same open connection.
                    SqlDataReader rdr = command.ExecuteReader();

                    while (rdr.Read())
                    {
                        DateTime date = rdr.GetDateTime(0);
                        // The column order here is date first, then employee id, which is the
                        // reverse of the deps query.
                        Int32 employeeID = rdr.GetInt32(1);

                        // An employee gets an entry only when the first of their rows arrives.
                        // Employees with no exported dates are absent from the dictionary, not
                        // mapped to empty sets.
                        if (!employeesDates.ContainsKey(employeeID))
                            employeesDates.Add(employeeID, new Hashtable());

                        // A date that repeats for the same employee, whether within a chunk or
                        // across chunks, would make Add throw.
                        employeesDates[employeeID].Add(date, null);
                    }
                    // This close is required before the next ExecuteReader. Without multiple
                    // active result sets enabled, a connection allows only one open reader at a
                    // time.
                    rdr.Close();
                }

                return employeesDates;
            }
            finally
            {
                conn.Close();
            }
        }


        /// <summary>
        /// Gets a hashtable which contains dates that have export results
        /// </summary>
        /// <param name="employeeID"></param>
        /// <returns></returns>
        public Hashtable GetExportedEmployeeDates(int employeeID, DateTime startDate, DateTime endDate) 
        {
            // The single-employee form of GetExportedEmployeeDatesMultipleEmpl. It returns one set
            // of dates instead of a dictionary.
            SqlCommand command= getSelectExportedEmployeeDatesCommand(conn);
            command.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
            command.Parameters[START_DATE_PARAM].Value = startDate;
            command.Parameters[END_DATE_PARAM].Value = endDate;

            try
            {
                conn.Open();
                SqlDataReader rdr = command.ExecuteReader();
                Hashtable dates = new Hashtable();

                while (rdr.Read())
                {
                    DateTime date = rdr.GetDateTime(0);
                    // The dates form a set keyed by DateTime, with null values. Any duplicate date
                    // throws.
                    dates.Add(date, null);
                }

                return dates;
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Checks to see if an employee has been already exported for a specified period of time (at least partially)
        /// </summary>
        /// <param name="employeeID"></param>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        public bool CheckEmployeeDatesExported(int employeeID, DateTime startDate, DateTime endDate) 
        {
            SqlCommand command= getCheckExportedEmployeeDatesCommand(conn);
            command.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
            command.Parameters[START_DATE_PARAM].Value = startDate;
            // DateTime.MaxValue is treated as meaning no end date, so END_DATE gets no value from
            // this call.
            if (endDate < DateTime.MaxValue)
                command.Parameters[END_DATE_PARAM].Value = endDate;

            try
            {
                conn.Open();
                // ExecuteNonQuery is enough here because the answer arrives through the output
                // parameter, not a result set.
                command.ExecuteNonQuery();

                // The procedure must set @EXPORTED. If it returns NULL, the value is DBNull and
                // this cast throws.
                return (bool)command.Parameters[EXPORTED_PARAM].Value;
            }
            finally
            {
                conn.Close();
            }


        }

        /// <summary>
        /// Updates the export results to the database.
        /// </summary>
        /// <param name="exportResults"></param>
        public void UpdateExportResults(ExportResults exportResults) 
        {
            // Convenience overload: runs on the shared connection with no transaction and with
            // batch updating on.
            UpdateExportResults(exportResults, null, true);
        }

        /// <summary>
        /// Updates the export results to the database.
        /// </summary>
        /// <param name="exportResults"></param>
        public void UpdateExportResults(ExportResults exportResults, SqlTransaction trans, bool useBatchUpdating) 
        {
            // Inside a transaction, the commands have to run on that transaction's own connection.
            // Otherwise they use the shared conn.
            SqlConnection sqlConn = (trans == null) ? conn : trans.Connection;

            // Hook up the commands to the DataAdapter.
            dataAdapter.InsertCommand = getInsertCommand(sqlConn, trans);
            // The same cached commands are rebound to the current connection and transaction on
            // every update.
            dataAdapter.UpdateCommand = getUpdateCommand(sqlConn, trans);
            dataAdapter.DeleteCommand = getDeleteCommand(sqlConn, trans);

            // With batch updating, row values are taken back from the output parameters
            if (useBatchUpdating)
            {
                // Batched updates only accept None or OutputParameters as the row source. This
                // setting still brings each inserted row's new RESULT_ID back into the row.
                dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.OutputParameters;
                dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.OutputParameters;
                dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.OutputParameters;

                // Use batch updating for better performance. 
                dataAdapter.UpdateBatchSize = 0;
            }
            else
            {
                // Both copies back the output parameters and the first returned row. That is only
                // allowed when rows are sent one at a time, hence the batch size of 1 below.
                dataAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.Both;
                dataAdapter.UpdateCommand.UpdatedRowSource = UpdateRowSource.Both;
                dataAdapter.DeleteCommand.UpdatedRowSource = UpdateRowSource.Both;
                // A size of 1 means one round trip per changed row, so the RowUpdated event fires
                // once per row.
                dataAdapter.UpdateBatchSize = 1;
            }

            // Update the database table, including the identity column. 
            DataHelper.UpdateSafely(dataAdapter, exportResults);
        }


        // This event handler is called after every row is updated by the DataAdapter.
        // raises this event
        private void dataAdapter_RowUpdated(object sender, SqlRowUpdatedEventArgs e)
        {
            // This handler is attached only when notifyUpdates was true. A missing subscriber is
            // treated as a usage error and throws during the update.
            if (RowUpdatedEventHandler != null)
            {
                // A batched update reports all of its rows in one event, so each row is passed on.
                DataRow[] rows = new DataRow[e.RowCount];
                // CopyToRows fills the array with every row in the batch that just ran. For
                // example, a batch of 50 rows gives 50 subscriber calls, and with a batch size of
                // 1 there is one call per event.
                e.CopyToRows(rows);
                foreach (DataRow row in rows)
                    RowUpdatedEventHandler(this, row);
            }
            else
                throw new ApplicationException("Event RowUpdated must be handled when notifyUpdates is true");
        }


        /// <summary>
        /// Deletes the export result record from the database.
        /// </summary>
        /// <param name="resultID"></param>
        public void DeleteExportResults(int resultID) 
        {
            // Runs the adapter's cached delete command directly, outside any transaction, with an
            // explicit RESULT_ID value.
            SqlCommand command = getDeleteCommand(conn, null);
            command.Parameters[RESULT_ID_PARAM].Value = resultID;

            try
            {
                conn.Open();
                command.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }


        /// <summary>
        /// Removes exported results for each exported employee for a number of employees for a specified number of days.
        /// </summary>
        /// <param name="parameters"></param>
        public void DeleteExportResultsMultiple(string parameters, DateTime startDate, DateTime endDate, string salaryPeriodName, SqlTransaction transaction) 
        {
            // Requires a non-null transaction, whose connection and transaction are bound to the
            // command. A null transaction throws here, before anything is sent.
            SqlCommand command = getDeleteMultipleCommand(transaction.Connection, transaction);
            command.Parameters[PARAMETERS_PARAM].Value = parameters;
            command.Parameters[START_DATE_PARAM].Value = startDate;
            command.Parameters[END_DATE_PARAM].Value = endDate;
            command.Parameters[SALARY_PERIOD_PARAM].Value = salaryPeriodName;

            try
            {
                conn.Open();
                command.ExecuteNonQuery();
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Unset 'IS exported' flag for a list of employees for a specified time period
        /// </summary>
        /// <param name="employeeIDString"></param>
        public void UnlockExportResultsMultipleEmployees(string employeeIDString, DateTime startDate, DateTime endDate) 
        {
            // A null or empty list does nothing: no connection is opened and no command is run.
            if (employeeIDString != null && employeeIDString.Length > 0)
            {
                // Always runs on the shared connection, without a transaction.
                SqlCommand command = getUnlockMultipleEmployeesCommand(conn, null);
                command.Parameters[EMPLOYEE_ID_STRING_PARAM].Value = employeeIDString;
                command.Parameters[START_DATE_PARAM].Value = startDate;
                command.Parameters[END_DATE_PARAM].Value = endDate;

                try
                {
                    conn.Open();
                    command.ExecuteNonQuery();
                }
                finally
                {
                    conn.Close();
                }
            }
        }

       #endregion
    }
}
