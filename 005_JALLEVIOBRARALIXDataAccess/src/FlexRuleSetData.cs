/*
 * Loads and saves rows of the FLEX_RULE_SETS table through stored procedures, using one
 * SqlDataAdapter and four SqlCommand objects cached per instance. GetFlexRuleSets fills a new
 * FlexRuleSets container, with or without a SET_ID filter. UpdateFlexRuleSets sets the insert,
 * update and delete commands on the adapter, all bound to the caller's transaction when there is
 * one, and passes it to DataHelper.UpdateSafely. DeleteFlexRuleSets runs the delete procedure
 * directly for a single id on the instance connection.
 */
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class FlexRuleSetData
	{
		public const string SET_ID_PARAM = "@SET_ID";
		public const string NAME_PARAM = "@NAME";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";

		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;

		SqlDataAdapter dataAdapter;

		SqlConnection conn=new SqlConnection(Configuration.ConnectionString);

		public FlexRuleSetData()
		{
			dataAdapter=new SqlDataAdapter();

			// This maps the adapter's default "Table" result name onto FLEX_RULE_SETS inside the
			// filled container.
			dataAdapter.TableMappings.Add("Table","FLEX_RULE_SETS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// The command is created only on the first call and reused afterwards, with
			// CleanCommandParameters applied before each reuse.
			if(selectCommand==null)
			{
				// create the command object and parameters
				selectCommand=new SqlCommand("[GetFlexRuleSets]");
				selectCommand.CommandType=CommandType.StoredProcedure;
				selectCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4);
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
				insertCommand=new SqlCommand("[InsertFlexRuleSets]");
				insertCommand.CommandType=CommandType.StoredProcedure;

				// The procedure's output SET_ID can be written back into each newly inserted row.
				insertCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,50,"NAME");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			// assign connection and transaction
			insertCommand.Connection=conn;
			insertCommand.Transaction=trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if(updateCommand==null)
			{
				// create the command object and parameters
				updateCommand=new SqlCommand("[UpdateFlexRuleSets]");
				updateCommand.CommandType=CommandType.StoredProcedure;

				SqlParameter param;

				param=updateCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID");
				// This uses the row's original SET_ID so that an edited key still addresses the
				// stored row.
				param.SourceVersion=DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,50,"NAME");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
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
				deleteCommand=new SqlCommand("[DeleteFlexRuleSets]");
				deleteCommand.CommandType=CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID");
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

		public FlexRuleSets GetFlexRuleSets()
		{
			dataAdapter.SelectCommand=getSelectCommand(conn);

			// Fill
			FlexRuleSets c=new FlexRuleSets();
			dataAdapter.Fill(c);
			
			return c;
		}
		public FlexRuleSets GetFlexRuleSets(int set_id)
		{
			dataAdapter.SelectCommand=getSelectCommand(conn);

			// Fill
			dataAdapter.SelectCommand.Parameters[ SET_ID_PARAM ].Value=set_id;
			FlexRuleSets c=new FlexRuleSets();
			dataAdapter.Fill(c);
			
			return c;
		}

		public void UpdateFlexRuleSets(FlexRuleSets flexrulesets)
		{
			UpdateFlexRuleSets(flexrulesets,null);
		}
		public void UpdateFlexRuleSets(FlexRuleSets flexrulesets, SqlTransaction trans)
		{
			// A supplied transaction forces its own connection, because a command's transaction
			// has to belong to the command's connection.
			SqlConnection connection=trans==null?conn:trans.Connection;

			dataAdapter.InsertCommand=getInsertCommand(connection,trans);
			dataAdapter.UpdateCommand=getUpdateCommand(connection,trans);
			dataAdapter.DeleteCommand=getDeleteCommand(connection,trans);

			JALLEVIO.BRARALIX.Common.Data.DataHelper.UpdateSafely(dataAdapter,flexrulesets);
		}

		public void DeleteFlexRuleSets(int set_id)
		{
			SqlCommand deleteCommand=getDeleteCommand(conn,null);
			// The transaction is null here, so this delete does not join any open caller
			// transaction.
			deleteCommand.Parameters[ SET_ID_PARAM ].Value=set_id;
			try
			{
				conn.Open();
				deleteCommand.ExecuteNonQuery();
			}
			finally
			{
				// The finally closes the connection even if the delete throws.
				conn.Close();
			}
		}
	}
}
