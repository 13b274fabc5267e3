/*
 * Loads and saves budget type rows through stored procedures, using one SqlConnection per
 * instance. Each command is built by its get method on first use and cached in a field. On later
 * calls the cached command goes through DataAccessHelper.CleanCommandParameters, then is pointed
 * at the current connection and transaction. Reads run through the shared SqlDataAdapter's Fill.
 * Writes either give the adapter all three row commands for DataHelper.UpdateSafely or run the
 * delete command directly by id. Because the commands and the adapter are shared fields, every
 * public method reassigns the parts it needs before running.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
namespace JALLEVIO.BRARALIX.DataAccess
{
	public class BudgetTypeData
	{
		public const string TYPE_ID_PARAM="@TYPE_ID";
		public const string NAME_PARAM="@NAME";
		public const string COUNTRY_CODE_PARAM="@COUNTRY_CODE";
		public const string IS_PREDEFINED_PARAM="@IS_PREDEFINED";
		public const string SHOW_IN_PLANS="@SHOW_IN_PLANS";

		/// <summary>
		/// The connection used whenever no transaction is supplied. DeleteBudgetTypes opens and
		/// closes it around its call, and Fill manages it for the reads.
		/// </summary>
		SqlConnection conn=new SqlConnection(Configuration.ConnectionString);
		SqlCommand selectCommand;
		SqlCommand  insertCommand;
		SqlCommand  updateCommand;
		SqlCommand  deleteCommand;
		SqlDataAdapter dataAdapter;
		
		public BudgetTypeData()
		{
			dataAdapter = new SqlDataAdapter();
			// Renames the adapter's default result table, so Fill loads the first result set into
			// the dataset's BUDGET_TYPES table and not into one called Table.
			dataAdapter.TableMappings.Add("Table","BUDGET_TYPES");
		}
      
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand==null)
			{
				selectCommand = new SqlCommand("[GetBudgetTypes]");
				selectCommand.CommandType=CommandType.StoredProcedure;
				// The select parameters have no source column, so their values never come from a
				// DataRow; the GetBudgetTypes overloads set them by hand.
				selectCommand.Parameters.Add(TYPE_ID_PARAM,SqlDbType.Int,4);

				selectCommand.Parameters.Add(COUNTRY_CODE_PARAM,SqlDbType.NChar,2);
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
				insertCommand = new SqlCommand("[InsertBudgetTypes]");
				insertCommand.CommandType=CommandType.StoredProcedure;
				// This output parameter is bound to TYPE_ID, so the id the procedure returns for
				// an inserted row can be carried back into that row's TYPE_ID column.
				insertCommand.Parameters.Add(TYPE_ID_PARAM,SqlDbType.Int,4,"TYPE_ID").Direction=ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,128,"NAME");
				insertCommand.Parameters.Add(IS_PREDEFINED_PARAM,SqlDbType.Bit,1,"IS_PREDEFINED");
				insertCommand.Parameters.Add(SHOW_IN_PLANS,SqlDbType.Bit,1,"SHOW_IN_PLANS");
				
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
				updateCommand = new SqlCommand("[UpdateBudgetTypes]");
				updateCommand.CommandType=CommandType.StoredProcedure;
				// The Original version lets a row whose TYPE_ID was edited in memory still be
				// matched by the key it had when it was loaded.
				updateCommand.Parameters.Add(TYPE_ID_PARAM,SqlDbType.Int,4,"TYPE_ID").SourceVersion=DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,128,"NAME");
				updateCommand.Parameters.Add(IS_PREDEFINED_PARAM,SqlDbType.Bit,1,"IS_PREDEFINED");
				updateCommand.Parameters.Add(SHOW_IN_PLANS,SqlDbType.Bit,1,"SHOW_IN_PLANS");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection=conn;
			updateCommand.Transaction=trans;
			return updateCommand;
		}
		private SqlCommand getDeleteCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (deleteCommand==null)
			{
				deleteCommand = new SqlCommand("[DeleteBudgetTypes]");
				deleteCommand.CommandType=CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(TYPE_ID_PARAM,SqlDbType.Int,4,"TYPE_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection=conn;
			deleteCommand.Transaction=trans;
			return deleteCommand;

		}


		public BudgetTypes GetBudgetTypes(string countryCode)
		{
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			// Only the country code is set here; the type id parameter keeps whatever value the
			// cached command holds after cleaning.
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value=countryCode;
			BudgetTypes budgettypes=new BudgetTypes();
			// Fill opens the closed connection itself and closes it again when done.
			dataAdapter.Fill(budgettypes);
			return budgettypes;
		}
		
		public BudgetTypes GetBudgetTypes(int type_id, string countryCode)
		{
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[TYPE_ID_PARAM].Value=type_id;
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value=countryCode;
			BudgetTypes budgettypes=new BudgetTypes();
			dataAdapter.Fill(budgettypes);
			return budgettypes;
		}
		public void UpdateBudgetTypes(BudgetTypes budgettypes)
		{
			UpdateBudgetTypes(budgettypes,null);
		}
		public void UpdateBudgetTypes(BudgetTypes budgettypes,SqlTransaction trans)
		{
			// With a transaction, its own connection is used so that every row command joins that
			// transaction; without one, the instance connection is used.
			SqlConnection conn=trans==null? this.conn : trans.Connection;
			dataAdapter.InsertCommand	=	getInsertCommand(conn,trans);
			dataAdapter.UpdateCommand	=	getUpdateCommand(conn,trans);
			dataAdapter.DeleteCommand	=	getDeleteCommand(conn,trans);
			
			DataHelper.UpdateSafely(dataAdapter,budgettypes);
			
		}
		
		public void DeleteBudgetTypes(int type_id)
		{
			SqlCommand cmd=getDeleteCommand(conn,null);
			// The id is set by hand because no DataRow is involved, so the TYPE_ID source column
			// mapping plays no part here.
			cmd.Parameters[TYPE_ID_PARAM].Value=type_id;
			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally

			{
				// Closing in finally leaves the connection closed even when the procedure throws,
				// so the next Open on this instance can succeed.
				conn.Close();
	
			}

		}
	}
}
