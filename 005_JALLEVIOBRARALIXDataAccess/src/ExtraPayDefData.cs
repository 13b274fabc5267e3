/*
 * Loads and saves rows of the EXTRA_PAY_DEFS table through stored procedures, using one
 * SqlDataAdapter and four SqlCommand objects that are built on first use and then cached. Readers
 * call GetExtraPayDefs to fill a new ExtraPayDefs container. Writers pass an edited container to
 * UpdateExtraPayDefs, which sets the insert, update and delete commands on the adapter and hands
 * it to DataHelper.UpdateSafely. DeleteExtraPayDefs skips the adapter and runs the delete
 * procedure directly for one id. The commands, adapter and connection are instance fields, so
 * every call on one instance reuses and reconfigures the same objects.
 */
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ExtraPayDefData
	{
		public const string DEF_ID_PARAM = "@DEF_ID";
		public const string EDITION_ID_PARAM = "@EDITION_ID";
		public const string ORDER_INDEX_PARAM = "@ORDER_INDEX";
		public const string TYPE_PARAM = "@TYPE";
		public const string NAME_PARAM = "@NAME";
		public const string PAY_RULE_PARAM = "@PAY_RULE";
		public const string ORIGINAL_SAL_PARAM = "@ORIGINAL_SAL";
		public const string DAYLY_SAL_PARAM = "@DAYLY_SAL";
		public const string WORK_DAYS_PARAM = "@WORK_DAYS";

		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;

		SqlDataAdapter dataAdapter;

		/// <summary>
		/// Connection owned by this instance and used whenever no transaction is supplied;
		/// DeleteExtraPayDefs opens and closes it explicitly.
		/// </summary>
		SqlConnection conn=new SqlConnection(Configuration.ConnectionString);

		public ExtraPayDefData()
		{
			dataAdapter=new SqlDataAdapter();

			// Fill names its first result table "Table", and this mapping renames it to
			// EXTRA_PAY_DEFS so the rows go into that table of the container.
			dataAdapter.TableMappings.Add("Table","EXTRA_PAY_DEFS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// The command is built once per instance, and later calls reuse the same command and
			// parameters, passing them to CleanCommandParameters before the connection is rebound.
			if(selectCommand==null)
			{
				// create the command object and parameters
				selectCommand=new SqlCommand("[GetExtraPayDefs]");
				selectCommand.CommandType=CommandType.StoredProcedure;
				// No source column is given because the value is set by hand in
				// GetExtraPayDefs(int), not read from a row.
				selectCommand.Parameters.Add(DEF_ID_PARAM,SqlDbType.Int,4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			// assign connection
			selectCommand.Connection=conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if(insertCommand==null)
			{
				// create the command object and parameters
				insertCommand=new SqlCommand("[InsertExtraPayDefs]");
				insertCommand.CommandType=CommandType.StoredProcedure;

				// Because this is an output parameter, the id the procedure returns can be copied
				// back into the new row's DEF_ID column after each insert.
				insertCommand.Parameters.Add(DEF_ID_PARAM,SqlDbType.Int,4,"DEF_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4,"EDITION_ID");
				insertCommand.Parameters.Add(ORDER_INDEX_PARAM,SqlDbType.Int,4,"ORDER_INDEX");
				insertCommand.Parameters.Add(TYPE_PARAM,SqlDbType.NVarChar,50,"TYPE");
				insertCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,50,"NAME");
				insertCommand.Parameters.Add(PAY_RULE_PARAM,SqlDbType.NVarChar,100,"PAY_RULE");
				insertCommand.Parameters.Add(ORIGINAL_SAL_PARAM,SqlDbType.Bit,1,"ORIGINAL_SAL");
				insertCommand.Parameters.Add(DAYLY_SAL_PARAM,SqlDbType.Bit,1,"DAYLY_SAL");
				insertCommand.Parameters.Add(WORK_DAYS_PARAM,SqlDbType.Bit,1,"WORK_DAYS");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			// assign connection and transaction
			insertCommand.Connection=conn;
			// The transaction may be null; when it is not, it belongs to conn, because
			// UpdateExtraPayDefs takes conn from the transaction.
			insertCommand.Transaction=trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if(updateCommand==null)
			{
				// create the command object and parameters
				updateCommand=new SqlCommand("[UpdateExtraPayDefs]");
				updateCommand.CommandType=CommandType.StoredProcedure;

				SqlParameter param;

				param=updateCommand.Parameters.Add(DEF_ID_PARAM,SqlDbType.Int,4,"DEF_ID");
				// This reads the row's original DEF_ID, so the procedure still targets the stored
				// row if DEF_ID was edited in memory.
				param.SourceVersion=DataRowVersion.Original;
				updateCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4,"EDITION_ID");
				updateCommand.Parameters.Add(ORDER_INDEX_PARAM,SqlDbType.Int,4,"ORDER_INDEX");
				updateCommand.Parameters.Add(TYPE_PARAM,SqlDbType.NVarChar,50,"TYPE");
				updateCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,50,"NAME");
				updateCommand.Parameters.Add(PAY_RULE_PARAM,SqlDbType.NVarChar,100,"PAY_RULE");
				updateCommand.Parameters.Add(ORIGINAL_SAL_PARAM,SqlDbType.Bit,1,"ORIGINAL_SAL");
				updateCommand.Parameters.Add(DAYLY_SAL_PARAM,SqlDbType.Bit,1,"DAYLY_SAL");
				updateCommand.Parameters.Add(WORK_DAYS_PARAM,SqlDbType.Bit,1,"WORK_DAYS");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			// assign connection and transaction
			updateCommand.Connection=conn;
			updateCommand.Transaction=trans;
			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if(deleteCommand==null)
			{
				// create the command object and parameters
				deleteCommand=new SqlCommand("[DeleteExtraPayDefs]");
				deleteCommand.CommandType=CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(DEF_ID_PARAM,SqlDbType.Int,4,"DEF_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			// assign connection and transaction
			deleteCommand.Connection=conn;
			deleteCommand.Transaction=trans;
			return deleteCommand;
		}

		public ExtraPayDefs GetExtraPayDefs()
		{
			// DEF_ID is given no value here, so which rows come back depends on how the procedure
			// treats that parameter.
			dataAdapter.SelectCommand=getSelectCommand(conn);

			// Fill
			ExtraPayDefs c=new ExtraPayDefs();
			dataAdapter.Fill(c);
			
			return c;
		}
		public ExtraPayDefs GetExtraPayDefs(int def_id)
		{
			dataAdapter.SelectCommand=getSelectCommand(conn);

			// Fill
			dataAdapter.SelectCommand.Parameters[ DEF_ID_PARAM ].Value=def_id;
			ExtraPayDefs c=new ExtraPayDefs();
			dataAdapter.Fill(c);
			
			return c;
		}

		public void UpdateExtraPayDefs(ExtraPayDefs extrapaydefs)
		{
			UpdateExtraPayDefs(extrapaydefs,null);
		}
		public void UpdateExtraPayDefs(ExtraPayDefs extrapaydefs, SqlTransaction trans)
		{
			// With a transaction, its own connection is used so all three commands run inside it;
			// without one, the instance connection is used.
			SqlConnection connection=trans==null?conn:trans.Connection;

			dataAdapter.InsertCommand=getInsertCommand(connection,trans);
			dataAdapter.UpdateCommand=getUpdateCommand(connection,trans);
			dataAdapter.DeleteCommand=getDeleteCommand(connection,trans);

			JALLEVIO.BRARALIX.Common.Data.DataHelper.UpdateSafely(dataAdapter,extrapaydefs);
		}

		public void DeleteExtraPayDefs(int def_id)
		{
			SqlCommand deleteCommand=getDeleteCommand(conn,null);
			// The cached delete command has its transaction reset to null here, so this path does
			// not run inside a caller's transaction.
			deleteCommand.Parameters[ DEF_ID_PARAM ].Value=def_id;
			try
			{
				conn.Open();
				deleteCommand.ExecuteNonQuery();
			}
			finally
			{
				// The finally closes the connection even when opening fails or the procedure
				// throws.
				conn.Close();
			}
		}
	}
}
