using System;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents the Extra Pay Set Editions table.
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class ExtraPaySetEditions : DataTable
	{
		#region Public Constants

		/// <summary>
		/// Edition rows link to a set through SET_ID, and extra-pay definitions link to an edition
		/// through EDITION_ID.
		/// </summary>
		public const string TABLE_NAME      = "EXTRA_PAY_SET_EDITIONS";

		public const string EDITION_ID_FIELD = "EDITION_ID";
		public const string SET_ID_FIELD 	 = "SET_ID";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD   = "END_DATE";
		public const string DESCRIPTION_FIELD   = "DESCRIPTION";

		#endregion
		#region Consructors

		public ExtraPaySetEditions()
		{
			buildTable();
		}

		#endregion

		#region Private Functions

		/// <summary>
		/// Builds the Extra Pay Set Editions Table with columns, primary key and default values.
		/// </summary>
		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn column;
			
			// IDs are generated locally, starting at 1, as soon as NewRow is called.
			// GetNewRowTable relies on these temporary IDs to pair new rows with their saved
			// counterparts.
			column = Columns.Add(EDITION_ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] {column};

			column = Columns.Add(SET_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			column = Columns.Add(START_DATE_FIELD, typeof(DateTime));
			column.AllowDBNull = false;

			// END_DATE may be null, meaning the edition has no end. GetEditionText shows this as
			// "..." and GetEditionDatePeriod treats it as DateTime.MaxValue.
			column = Columns.Add(END_DATE_FIELD, typeof(DateTime)); 

			column = Columns.Add(DESCRIPTION_FIELD, typeof(string)); 
		}

		#endregion

		/// <summary>
		/// Deletes every edition of the set and, for each one, its extra-pay definitions.
		/// </summary>
		public void DeleteSet(int setID, ExtraPayDefs extraPayDefs)
		{
			// Get set rows with different editions
			DataRow[] setRows = Select(string.Format("{0} = {1}", SET_ID_FIELD, setID));

			foreach (DataRow setRow in setRows)
			{
				// Delete extraPay defs
				int editionID = (int) setRow[EDITION_ID_FIELD];
				setRow.Delete();
				extraPayDefs.DeleteEdition(editionID);
			}
		}

		/// <summary>
		/// Gets the Extra Pay Set edition that has the lates start date.
		/// </summary>
		public DataRow GetNewestEdition(int extraPaySetID)
		{
			// Sorted by START_DATE descending, so the first row is the latest edition. Returns
			// null when the set has no editions.
			string selectCriteria = string.Format(
				"{0} = {1}", 
				SET_ID_FIELD, 
				extraPaySetID);
				
			string sortCriteria = string.Format(
				"{0} DESC", 
				START_DATE_FIELD);

			DataRow[] result = Select(selectCriteria, sortCriteria);

			if (result.Length > 0)
			{
				return result[0];
			}
			else
			{
				return null;
			}
		}

		public static string GetEditionText(DataRow edition)
		{
			DateTime startDate   = (DateTime) edition[START_DATE_FIELD];
			
			DateTime endDate = (edition[END_DATE_FIELD] == System.DBNull.Value) ?
				DateTime.MaxValue :
				(DateTime) edition[END_DATE_FIELD];

			return string.Format(
				"{0} - {1}",
				startDate.ToShortDateString(),
				(endDate == DateTime.MaxValue) ? "..." : endDate.ToShortDateString());
		}

		/// <summary>
		/// Gets the edition rows for a set with start and end dates, ordered by start date.
		/// </summary>
		/// <param name="setID">The database ID of the set.</param>
		/// <returns>An array with the filtered and sorted rows.</returns>
		public DataRow[] GetSetRows(int setID)
		{
			return Select(string.Format("{0} = {1}", SET_ID_FIELD, setID), string.Format("{0} ASC", START_DATE_FIELD));
		}

		/// <summary>
		/// Looks up a one-day period. If editions overlap on that day, the one with the earliest
		/// start date is returned. Returns null when no edition covers the date.
		/// </summary>
		public DataRow GetEdition(int setID, DateTime date)
		{
			DataRow[] result = GetSetRows(setID, date, date);
			if (result.Length > 0)
			{
				return result[0];
			}

			return null;
		}

		/// <summary>
		/// Gets the edition rows for a set which are valid during the given period and sorts them by the start date.
		/// </summary>
		/// <param name="setID">The database ID of the set.</param>
		/// <param name="startDate">The start date of the period.</param>
		/// <param name="endDate">The end date of the period.</param>
		/// <returns>An array with the filtered and sorted rows.</returns>
		public DataRow[] GetSetRows(int setID, DateTime startDate, DateTime endDate)
		{
			// This is an overlap test: the edition must end on or after the period start (or have
			// no end) and must start on or before the period end. Dates are compared as yyyy-MM-dd
			// literals, so any time part in the period arguments is ignored.
			return Select(
				string.Format(
					"{0} = {1} AND ({2} >= '{3}' OR {2} IS Null) AND {4} <= '{5}'",
					SET_ID_FIELD,
					setID,
					END_DATE_FIELD,
					startDate.ToString("yyyy-MM-dd"),
					START_DATE_FIELD,
					endDate.ToString("yyyy-MM-dd")),
				string.Format("{0} ASC", START_DATE_FIELD));
		}

		/// <summary>
		/// Maps the temporary ID of each Added row to the row itself. Hashtable.Add throws if two
		/// rows share an ID.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newExtraPaySetTable = new Hashtable();
			
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow originalExtrapaySetRow in newRows)
			{
				int originalExtraPaySetID = (int) originalExtrapaySetRow[EDITION_ID_FIELD];
				newExtraPaySetTable.Add(originalExtraPaySetID, originalExtrapaySetRow);
			}

			return newExtraPaySetTable;
		}

		public void UpdateExtraPaySetIDs(Hashtable newExtraPaySetTable)
		{
			DataHelper.ReplaceIDs(this, newExtraPaySetTable, SET_ID_FIELD);
		}

		/// <summary>
		/// A missing start becomes DateTime.MinValue and a missing end becomes DateTime.MaxValue,
		/// so the period is open on that side.
		/// </summary>
		public static DatePeriod GetEditionDatePeriod(DataRow editionRow)
		{
			DateTime startDate = DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime endDate   = DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);

			return new DatePeriod(startDate, endDate);
		}

		/// <summary>
		/// EDITION_ID and SET_ID are not written. Definitions are nested inside the edition
		/// element, and the link is rebuilt from this nesting when loading.
		/// </summary>
		public static void EncodeAsXml(DataRow row, ExtraPayDefs extraPayDefs, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			int editionID = (int) row[EDITION_ID_FIELD];

			DataRow[] editionRows = extraPayDefs.GetEditionRows(editionID);

			foreach (DataRow editionRow in editionRows)
			{
				ExtraPayDefs.EncodeAsXml(editionRow, ref xmlWriter);
			}

			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, int extraPaySetID, ref ExtraPayDefs extraPayDefs)
		{
			DataRow editionRow = NewRow();

			editionRow[SET_ID_FIELD] = extraPaySetID;
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref editionRow);
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref editionRow);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref editionRow);

			// NewRow has already assigned the auto-increment ID. It is read here so the child
			// definitions can be linked to the edition before they are loaded.
			int editionID = (int) editionRow[EDITION_ID_FIELD];

			Rows.Add(editionRow);
			
			foreach (XmlNode child in node.ChildNodes)
			{
				extraPayDefs.LoadFromXml(child, editionID);
			}
		}

	}
}
