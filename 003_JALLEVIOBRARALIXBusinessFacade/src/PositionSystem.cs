/*
 * Reads positions for a country code and saves position changes inside a transaction the caller
 * owns. After the write it renumbers translations for the inserted rows and logs the changes.
 * Nothing is committed or rolled back here.
 */
using System.Collections;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class PositionSystem
	{
		PositionData positionData = new PositionData();

		public Positions GetPositions(string countryCode)
		{
			return positionData.GetPositions(countryCode);
		}

		public void UpdatePositions(Positions positions, ref Translations translations, SqlTransaction transaction)
		{
			Hashtable insertedRows, modifiedRows, deletedRows;
			// Taken before the write; the inserted-row table then drives the translation update
			// and the log.
			DataHelper.GetChangedRowTables(positions, "ID", out insertedRows, out modifiedRows, out deletedRows);

			positionData.UpdatePositions(positions, transaction);
			translations.UpdateValueIDs(TranslationTypes.POSITION, insertedRows, "ID");

			LogSystem.AddAsChangesToMemLog("Positions", insertedRows, modifiedRows, deletedRows);
		}
	}
}
