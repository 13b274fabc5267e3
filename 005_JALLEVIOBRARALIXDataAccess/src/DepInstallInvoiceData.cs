/*
 * Reads and writes department install invoice rows through stored procedures, filling and saving a
 * DepInstallInvoices data set. One connection from the configured connection string and one
 * adapter mapped to DEP_INSTALL_INVOICES serve the whole instance. The four procedure commands are
 * built once, cached and rebound to the current connection and transaction on every request. Reads
 * use the adapter's Fill, and saves pass the adapter to DataHelper.UpdateSafely. Single-row
 * deletes and the status lookup open and close the shared connection directly.
 */
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Collections;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
   public class DepInstallInvoiceData
   {
      public const string INVOICE_ID_PARAM = "@INVOICE_ID";
      public const string INSTALL_ID_PARAM = "@INSTALL_ID";
      public const string INVOICE_EXT_ID_PARAM = "@INVOICE_EXT_ID";
      public const string DATE_PARAM = "@DATE";
      public const string AMOUNT_PARAM = "@AMOUNT";
      public const string CURRENCY_NAME_PARAM = "@CURRENCY_NAME";
      public const string STATUS_PARAM = "@STATUS";
      public const string NOTE_PARAM = "@NOTE";
      /// <summary>
      /// Only the select command uses this, to filter invoices by department. None of the write
      /// procedures take it.
      /// </summary>
      public const string DEP_ID_PARAM = "@DEP_ID";
      private SqlCommand selectCommand = null;
      private SqlCommand insertCommand = null;
      private SqlCommand updateCommand = null;
      private SqlCommand deleteCommand = null;
      private SqlDataAdapter dataAdapter = null;
      /// <summary>
      /// Shared by every call made without a transaction. It is opened explicitly only by
      /// DeleteDepInstallInvoices and FindDistinctInvoiceStatuses, which close it in finally
      /// blocks.
      /// </summary>
      private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
      public DepInstallInvoiceData()
      {
         dataAdapter = new SqlDataAdapter();
         // Fill names its first result set "Table", so this mapping loads the rows into the
         // DEP_INSTALL_INVOICES table of the target data set.
         dataAdapter.TableMappings.Add("Table", "DEP_INSTALL_INVOICES");
      }
      private SqlCommand getSelectCommand(SqlConnection conn)
      {
         // The first call builds the command. Every later call passes the cached command to
         // DataAccessHelper.CleanCommandParameters instead of building a new one.
         if (selectCommand == null)
         {
            selectCommand = new SqlCommand("[GetDepInstallInvoices]");
            selectCommand.CommandType = CommandType.StoredProcedure;
            selectCommand.Parameters.Add(DepInstallInvoiceData.DEP_ID_PARAM, SqlDbType.Int, 4);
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
            insertCommand = new SqlCommand("[InsertDepInstallInvoices]");
            insertCommand.CommandType = CommandType.StoredProcedure;
            // This is an output parameter: after each inserted row, the adapter writes the id
            // returned by the procedure back into that row's INVOICE_ID column.
            insertCommand.Parameters.Add(DepInstallInvoiceData.INVOICE_ID_PARAM, SqlDbType.Int, 4, "INVOICE_ID").Direction = ParameterDirection.Output;
            insertCommand.Parameters.Add(DepInstallInvoiceData.INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID");
            insertCommand.Parameters.Add(DepInstallInvoiceData.INVOICE_EXT_ID_PARAM, SqlDbType.Int, 4, "INVOICE_EXT_ID");
            // DATE is sent as DateTime and AMOUNT as Money. CURRENCY_NAME is a fixed
            // three-character NChar, STATUS holds up to 50 characters and NOTE up to 250. The
            // update command declares the same list, so a column change must be made in both
            // places.
            insertCommand.Parameters.Add(DepInstallInvoiceData.DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
            insertCommand.Parameters.Add(DepInstallInvoiceData.AMOUNT_PARAM, SqlDbType.Money, 8, "AMOUNT");
            insertCommand.Parameters.Add(DepInstallInvoiceData.CURRENCY_NAME_PARAM, SqlDbType.NChar, 3, "CURRENCY_NAME");
            insertCommand.Parameters.Add(DepInstallInvoiceData.STATUS_PARAM, SqlDbType.NVarChar, 50, "STATUS");
            insertCommand.Parameters.Add(DepInstallInvoiceData.NOTE_PARAM, SqlDbType.NVarChar, 250, "NOTE");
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
            updateCommand = new SqlCommand("[UpdateDepInstallInvoices]");
            updateCommand.CommandType = CommandType.StoredProcedure;
            // The Original version locates the row by the id it had when it was loaded, so an
            // edited INVOICE_ID does not redirect the update.
            updateCommand.Parameters.Add(DepInstallInvoiceData.INVOICE_ID_PARAM, SqlDbType.Int, 4, "INVOICE_ID").SourceVersion = DataRowVersion.Original;
            updateCommand.Parameters.Add(DepInstallInvoiceData.INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID");
            updateCommand.Parameters.Add(DepInstallInvoiceData.INVOICE_EXT_ID_PARAM, SqlDbType.Int, 4, "INVOICE_EXT_ID");
            updateCommand.Parameters.Add(DepInstallInvoiceData.DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
            updateCommand.Parameters.Add(DepInstallInvoiceData.AMOUNT_PARAM, SqlDbType.Money, 8, "AMOUNT");
            updateCommand.Parameters.Add(DepInstallInvoiceData.CURRENCY_NAME_PARAM, SqlDbType.NChar, 3, "CURRENCY_NAME");
            updateCommand.Parameters.Add(DepInstallInvoiceData.STATUS_PARAM, SqlDbType.NVarChar, 50, "STATUS");
            updateCommand.Parameters.Add(DepInstallInvoiceData.NOTE_PARAM, SqlDbType.NVarChar, 250, "NOTE");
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
            deleteCommand = new SqlCommand("[DeleteDepInstallInvoices]");
            deleteCommand.CommandType = CommandType.StoredProcedure;
            // Only the key is bound. In adapter saves the key comes from each deleted row's
            // INVOICE_ID, and in DeleteDepInstallInvoices it is set by hand.
            deleteCommand.Parameters.Add(DepInstallInvoiceData.INVOICE_ID_PARAM, SqlDbType.Int, 4, "INVOICE_ID");
         }
         else
            DataAccessHelper.CleanCommandParameters(deleteCommand);
         deleteCommand.Connection = conn;
         deleteCommand.Transaction = trans;
         return deleteCommand;
      }
      /// <summary>
      /// Sets no value on the department parameter. The overload below sets it.
      /// </summary>
      public DepInstallInvoices GetDepInstallInvoices()
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         DepInstallInvoices d = new DepInstallInvoices();
         dataAdapter.Fill(d);
         return d;
      }
      public DepInstallInvoices GetDepInstallInvoices(int departmentID)
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;
         DepInstallInvoices d = new DepInstallInvoices();
         dataAdapter.Fill(d);
         return d;
      }
      public void UpdateDepInstallInvoices(DepInstallInvoices depinstallinvoices)
      {
         UpdateDepInstallInvoices(depinstallinvoices, null);
      }
      public void UpdateDepInstallInvoices(DepInstallInvoices depinstallinvoices, SqlTransaction trans)
      {
         // With a transaction, all three commands use its connection and enlist in it. Otherwise
         // they use this instance's connection.
         SqlConnection c = trans == null ? conn : trans.Connection;
         dataAdapter.InsertCommand = getInsertCommand(c, trans);
         dataAdapter.UpdateCommand = getUpdateCommand(c, trans);
         dataAdapter.DeleteCommand = getDeleteCommand(c, trans);
         DataHelper.UpdateSafely(dataAdapter, depinstallinvoices);
      }
      public void DeleteDepInstallInvoices(int invoice_id)
      {
         // Passing null clears any transaction that an earlier transactional save left on the
         // cached delete command.
         SqlCommand c = getDeleteCommand(conn, null);
         c.Parameters[INVOICE_ID_PARAM].Value = invoice_id;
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

      public Hashtable FindDistinctInvoiceStatuses()
      {
         // NULL statuses are filtered out, so GetString never reads a null below.
         SqlCommand command = new SqlCommand("SELECT DISTINCT(STATUS) FROM " +
            "DEP_INSTALL_INVOICES WHERE NOT STATUS IS NULL", conn);
         // Maps each lower-cased, trimmed status to one stored spelling of it. If the table has no
         // statuses, the result is empty.
         Hashtable statuses = new Hashtable();
         try
         {
            conn.Open();
            SqlDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
               // Example: reading "Paid" and then "paid " stores the key "paid" once, mapped to
               // "paid ". The query has no ORDER BY, so which spelling survives depends on the
               // order the server returns the rows.
               string status = reader.GetString(0);
               // DISTINCT compares statuses by the column collation. Two stored values that differ
               // only in case or edge spaces can still give the same key, and the later value then
               // replaces the earlier one.
               statuses[status.ToLower().Trim()] = status;
            }
         }
         finally
         {
            conn.Close();
         }
         return statuses;
      }
   }
}
