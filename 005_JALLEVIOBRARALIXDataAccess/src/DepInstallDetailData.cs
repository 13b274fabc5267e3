/*
 * Reads and writes department install detail rows through stored procedures, filling and saving a
 * DepInstallDetails data set. Each instance owns one connection built from the configured
 * connection string, and one data adapter whose default result table is mapped to
 * DEP_INSTALL_DETAILS. The select, insert, update and delete commands are created on first use,
 * kept in fields and reused. Each getter rebinds the connection and transaction before handing a
 * command back. Reads go through the adapter's Fill, and saves pass the adapter to
 * DataHelper.UpdateSafely. The single-row delete and the distinct-name lookup open and close the
 * shared connection themselves.
 */
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Collections;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
   public class DepInstallDetailData
   {
      public const string DETAIL_ID_PARAM = "@DETAIL_ID";
      public const string INSTALL_ID_PARAM = "@INSTALL_ID";
      public const string NAME_PARAM = "@NAME";
      public const string VALUE_PARAM = "@VALUE";
      public const string DEP_ID_PARAM = "@DEP_ID";
      /// <summary>
      /// The adapter and the direct delete share these cached instances. Each getter call therefore
      /// overwrites the connection and transaction that the previous call left on the command.
      /// </summary>
      private SqlCommand selectCommand = null;
      private SqlCommand insertCommand = null;
      private SqlCommand updateCommand = null;
      private SqlCommand deleteCommand = null;
      private SqlDataAdapter dataAdapter = null;
      /// <summary>
      /// Used by every method that gets no transaction. It is opened and closed explicitly only in
      /// DeleteDepInstallDetails and FindDistinctDetailNames.
      /// </summary>
      private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
      public DepInstallDetailData()
      {
         dataAdapter = new SqlDataAdapter();
         // Fill names its first result set "Table", so this mapping puts the rows into the
         // DEP_INSTALL_DETAILS table of the data set being filled.
         dataAdapter.TableMappings.Add("Table", "DEP_INSTALL_DETAILS");
      }
      private SqlCommand getSelectCommand(SqlConnection conn)
      {
         // The first call builds the command. Every later call passes the cached command to
         // DataAccessHelper.CleanCommandParameters instead of rebuilding it.
         if (selectCommand == null)
         {
            selectCommand = new SqlCommand("[GetDepInstallDetails]");
            selectCommand.CommandType = CommandType.StoredProcedure;
            selectCommand.Parameters.Add(DepInstallDetailData.DEP_ID_PARAM, SqlDbType.Int, 4);
         }
         else
            DataAccessHelper.CleanCommandParameters(selectCommand);
         selectCommand.Connection = conn;
         return selectCommand;
      }
      private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (insertCommand == null)
         {
            insertCommand = new SqlCommand("[InsertDepInstallDetails]");
            insertCommand.CommandType = CommandType.StoredProcedure;
            // This is an output parameter: after each inserted row, the adapter copies the id
            // returned by the procedure into that row's DETAIL_ID column.
            insertCommand.Parameters.Add(DepInstallDetailData.DETAIL_ID_PARAM, SqlDbType.Int, 4, "DETAIL_ID").Direction = ParameterDirection.Output;
            insertCommand.Parameters.Add(DepInstallDetailData.INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID");
            insertCommand.Parameters.Add(DepInstallDetailData.NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
            insertCommand.Parameters.Add(DepInstallDetailData.VALUE_PARAM, SqlDbType.NVarChar, 400, "VALUE");
         }
         else
            DataAccessHelper.CleanCommandParameters(insertCommand);
         insertCommand.Connection = conn;
         insertCommand.Transaction = trans;
         return insertCommand;
      }
      private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (updateCommand == null)
         {
            updateCommand = new SqlCommand("[UpdateDepInstallDetails]");
            updateCommand.CommandType = CommandType.StoredProcedure;
            // The Original version matches the row by the id it had when it was loaded, so editing
            // DETAIL_ID in the data set does not send the update to another row.
            updateCommand.Parameters.Add(DepInstallDetailData.DETAIL_ID_PARAM, SqlDbType.Int, 4, "DETAIL_ID").SourceVersion = DataRowVersion.Original;
            updateCommand.Parameters.Add(DepInstallDetailData.INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID");
            updateCommand.Parameters.Add(DepInstallDetailData.NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
            updateCommand.Parameters.Add(DepInstallDetailData.VALUE_PARAM, SqlDbType.NVarChar, 400, "VALUE");
         }
         else
            DataAccessHelper.CleanCommandParameters(updateCommand);
         updateCommand.Connection = conn;
         updateCommand.Transaction = trans;
         return updateCommand;
      }
      private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (deleteCommand == null)
         {
            deleteCommand = new SqlCommand("[DeleteDepInstallDetails]");
            deleteCommand.CommandType = CommandType.StoredProcedure;
            deleteCommand.Parameters.Add(DepInstallDetailData.DETAIL_ID_PARAM, SqlDbType.Int, 4, "DETAIL_ID");
         }
         else
            DataAccessHelper.CleanCommandParameters(deleteCommand);
         deleteCommand.Connection = conn;
         deleteCommand.Transaction = trans;
         return deleteCommand;
      }
      public DepInstallDetails GetDepInstallDetails()
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         DepInstallDetails d = new DepInstallDetails();
         dataAdapter.Fill(d);
         return d;
      }
      /// <summary>
      /// The overload above sets no value on the department parameter. This one limits the
      /// procedure to the given department id.
      /// </summary>
      public DepInstallDetails GetDepInstallDetails(int departmentID)
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
         DepInstallDetails d = new DepInstallDetails();
         dataAdapter.Fill(d);
         return d;
      }
      public void UpdateDepInstallDetails(DepInstallDetails depinstalldetails)
      {
         UpdateDepInstallDetails(depinstalldetails, null);
      }
      public void UpdateDepInstallDetails(DepInstallDetails depinstalldetails, SqlTransaction trans)
      {
         // With a transaction, all three commands run on its connection and enlist in it. Without
         // one, they use this instance's own connection.
         SqlConnection c = trans == null ? conn : trans.Connection;
         dataAdapter.InsertCommand = getInsertCommand(c, trans);
         dataAdapter.UpdateCommand = getUpdateCommand(c, trans);
         dataAdapter.DeleteCommand = getDeleteCommand(c, trans);
         DataHelper.UpdateSafely(dataAdapter, depinstalldetails);
      }
      public void DeleteDepInstallDetails(int detail_id)
      {
         // Passing null clears any transaction that an earlier transactional save left on the
         // cached delete command.
         SqlCommand c = getDeleteCommand(conn, null);
         c.Parameters[DETAIL_ID_PARAM].Value = detail_id;
         try
         {
            // The finally block closes the connection even when the procedure throws.
            conn.Open();
            c.ExecuteNonQuery();
         }
         finally
         {
            conn.Close();
         }
      }
      public Hashtable FindDistinctDetailNames()
      {
         SqlCommand command = new SqlCommand("SELECT DISTINCT(NAME) FROM " +
            "DEP_INSTALL_DETAILS WHERE NOT NAME IS NULL", conn);
         Hashtable names = new Hashtable();
         try
         {
            conn.Open();
            SqlDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
               // The WHERE clause excludes NULL, so GetString never meets a null column here.
               string name = reader.GetString(0);
               // If two distinct stored names normalize to the same key, the first one read is
               // kept.
               string key = name.ToLower().Trim();
               // Example: stored names "Voltage " and "voltage" both produce the key "voltage".
               // ToLower follows the current culture. If the table has no names, the result is an
               // empty Hashtable.
               if (!names.ContainsKey(key))
                  names.Add(key, name);
            }
         }
         finally
         {
            conn.Close();
         }
         return names;
      }
   }
}
