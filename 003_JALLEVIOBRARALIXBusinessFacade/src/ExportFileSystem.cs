/*
 * Reads export files and their detail rows, and saves edits to both tables in one SQL transaction.
 * The file rows are written before the detail rows, so the detail rows can take the keys of newly
 * added files. The change sets go to the in-memory log only after the commit.
 */
using System;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for ExportFileSystem.
	/// </summary>
	public class ExportFileSystem
	{
		private ExportFileData data = new ExportFileData();
		private ExportFileDetailData detailData = new ExportFileDetailData();

		public ExportFiles GetExportFiles()
		{
			return data.GetExportFiles();
		}

		public ExportFileDetails GetExportFileDetails()
		{
			return detailData.GetExportFileDetails();
		}

		public void UpdateExportFiles(ExportFiles exportFiles, ExportFileDetails exportFileDetails)
		{
			using (SqlConnection conn = new SqlConnection(Configuration.ConnectionString))
			{
				conn.Open();
				SqlTransaction transaction = conn.BeginTransaction();
				try
				{
					// Export Files
					System.Collections.Hashtable addedRows, updatedRows, deletedRows;
					DataHelper.GetChangedRowTables(exportFiles, "FILE_ID", out addedRows, out updatedRows, out deletedRows);
					data.UpdateExportFiles(exportFiles, transaction);
					// Uses the added-row table captured before the file rows were saved, so it
					// must run after UpdateExportFiles and before the details are written.
					exportFileDetails.UpdateExportFileIDs(addedRows);
					detailData.UpdateExportFileDetails(exportFileDetails, transaction);
					
					transaction.Commit();
					LogSystem.AddAsChangesToMemLog("Export files", addedRows, updatedRows, deletedRows);
				} 
				catch (Exception ex) 
				{
					// Any failure undoes both tables, and the log call after the commit is
					// skipped.
					transaction.Rollback();
					throw ex;
				}
			}
		}
	}
}
