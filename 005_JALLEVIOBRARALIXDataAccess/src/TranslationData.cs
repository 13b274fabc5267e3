/*
 * Loads and saves translation rows (ID, TYPE, VALUE_ID, COUNTRY_CODE, HE_NAME, SHE_NAME) through
 * stored procedures driven by one SqlDataAdapter. Commands are built once per instance and cached;
 * each getter binds the cached command to the given connection and transaction again. Reads fill a
 * new Translations object through the adapter; writes give the adapter its insert, update and
 * delete commands and pass it to DataHelper.UpdateSafely, optionally inside a caller's
 * transaction.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class TranslationData
	{
		public const string ID_PARAM = "@ID";
		public const string TYPE_PARAM = "@TYPE";
		public const string VALUE_ID_PARAM = "@VALUE_ID";
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
		public const string HE_NAME_PARAM = "@HE_NAME";
		public const string SHE_NAME_PARAM = "@SHE_NAME";
	
		private SqlCommand selectCommand, insertCommand, updateCommand, deleteCommand;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);


		public TranslationData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source name "Table" to TRANSLATIONS, so rows filled into
			// a DataSet land in that table.
			dataAdapter.TableMappings.Add("Table", "TRANSLATIONS");
		}
	
		#region private setters

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetTranslations]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertTranslations]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter mapped to the ID column, so the key the procedure returns is
				// written back into the inserted row.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4,"ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 10, "TYPE");
				insertCommand.Parameters.Add(VALUE_ID_PARAM, SqlDbType.NVarChar, 10, "VALUE_ID");
				insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				insertCommand.Parameters.Add(HE_NAME_PARAM, SqlDbType.NVarChar, 50, "HE_NAME");
				insertCommand.Parameters.Add(SHE_NAME_PARAM, SqlDbType.NVarChar, 50, "SHE_NAME");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			// Assigned on every call, so a null here clears a transaction left from an earlier use
			// of the cached command.
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateTranslations]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Uses the row's original ID, so the procedure finds the row as it was loaded even
				// if ID was edited.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 10, "TYPE");
				updateCommand.Parameters.Add(VALUE_ID_PARAM, SqlDbType.NVarChar, 10, "VALUE_ID");
				updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				updateCommand.Parameters.Add(HE_NAME_PARAM, SqlDbType.NVarChar, 50, "HE_NAME");
				updateCommand.Parameters.Add(SHE_NAME_PARAM, SqlDbType.NVarChar, 50, "SHE_NAME");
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
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteTranslations]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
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

		public Translations GetTranslations()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			Translations result = new Translations();
			// Fill opens the closed connection itself and closes it again afterwards.
			dataAdapter.Fill(result);
			return result;
		}

		public Translations GetTranslations(int id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Only this overload assigns @ID; the parameterless one sets no value for it.
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;
			Translations result = new Translations();
			dataAdapter.Fill(result);
			return result;
		}

		public void UpdateTranslations(Translations translations)
		{
			UpdateTranslations(translations, null);
		}

		public void UpdateTranslations(Translations translations, SqlTransaction trans)
		{
			// With a transaction, its own connection is used, since the commands must run on the
			// connection the transaction belongs to.
			SqlConnection c = (trans == null) ? conn : trans.Connection;

			dataAdapter.InsertCommand = getInsertCommand(c, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(c, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(c, trans);
			DataHelper.UpdateSafely(dataAdapter, translations);
		}

		public void DeleteTranslations(int id)
		{
			SqlCommand cmd = getDeleteCommand(conn, null);
			// Here @ID is set directly instead of being taken from a row's ID column.
			cmd.Parameters[ID_PARAM].Value = id;

			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}
	}
}
