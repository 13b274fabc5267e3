/*
 * Fetches export result statistics for a date range and a string of department IDs, passing each
 * query to one shared data-access object. The two detail queries also have their account
 * descriptions translated before the result is returned.
 */
using System;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.Common;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for StatisticSystem.
	/// </summary>
	public class StatisticSystem
	{
		public StatisticSystem()
		{
		}

		private ExportResultStatData exportResultStatData = new ExportResultStatData();

		public ExportResultSum GetExportResultSum(DateTime startDate, DateTime endDate, string depIDs)
		{
			return exportResultStatData.GetExportResultSum(startDate, endDate, depIDs);
		}

		/// <summary>
		/// Takes the same arguments as GetExportResultSum but calls the data layer's by-date query.
		/// </summary>
		public ExportResultSum GetExportResultSumByDate(DateTime startDate, DateTime endDate, string depIDs)
		{
			return exportResultStatData.GetExportResultSumByDate(startDate, endDate, depIDs);
		}

		public ExportResultStatDetailSum GetExportResultStatDetailSum(DateTime startDate, DateTime endDate, string depIDs)
		{
			ExportResultStatDetailSum exportResultStatDetailSum = exportResultStatData.GetExportResultStatDetailSum(startDate, endDate, depIDs);
			// The translation is applied to the returned object itself, so callers get it already
			// translated; the by-date variant below does the same.
			exportResultStatDetailSum.TranslateAccountDesc();
			return exportResultStatDetailSum;
		}

		public ExportResultStatDetailSum GetExportResultStatDetailSumByDate(DateTime startDate, DateTime endDate, string depIDs)
		{
			ExportResultStatDetailSum exportResultStatDetailSumByDate = exportResultStatData.GetExportResultStatDetailSumByDate(startDate, endDate, depIDs);
			exportResultStatDetailSumByDate.TranslateAccountDesc();
			return exportResultStatDetailSumByDate;
		}
	}
}
