/*
 * Stores dated editions of default break sets. Each row ties an edition ID to a set, with a
 * required start date and an optional end date, where null means open-ended. Queries select a
 * set's editions by newest start, in start order, or by overlap with a date range. Deletion and
 * XML export/import also walk each edition's break definitions in DefaultBreakDefs, linking them
 * by edition ID.
 */
using System;
using System.Collections;
using System.Data;
using System.Xml;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class DefaultBreakSetEditions : DataTable
	{
		public const string TABLE_NAME 				= "DEFAULT_BREAK_SET_EDITIONS";

		public const string EDITION_ID_FIELD 		= "EDITION_ID";
		public const string SET_ID_FIELD 			= "SET_ID";
		public const string START_DATE_FIELD 		= "START_DATE";
		public const string END_DATE_FIELD 			= "END_DATE";
		public const string DESCRIPTION_FIELD 		= "DESCRIPTION";


		public DefaultBreakSetEditions()
		{
			buildTable();
		}


		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn primaryKey = Columns.Add(EDITION_ID_FIELD, typeof(int));
				primaryKey.AllowDBNull = false;				// Primary keys must not allow NULLs
				primaryKey.AutoIncrement = true;			// The primary key should auto-increment
				primaryKey.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{primaryKey};
			
			Columns.Add(SET_ID_FIELD, typeof(int)).AllowDBNull = false;
			Columns.Add(START_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			Columns.Add(END_DATE_FIELD, typeof(DateTime));
			Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}



		/// <summary>	
		/// Deletes all editions of the setID and also all break definitions.
		/// </summary>
		public void DeleteSet(int setID, DefaultBreakDefs defaultBreakDefs)
		{
			DataRow[] rows = Select(string.Format("{0} = {1}", SET_ID_FIELD, setID));
			foreach(DataRow row in rows)
			{
				// The ID is read before Delete because a deleted row's current values can no
				// longer be read. It is then used to delete that edition's break definitions.
				int editionID = (int)row[EDITION_ID_FIELD];
				row.Delete();
				defaultBreakDefs.DeleteEdition(editionID);
			}
		}



		/// <summary>
		/// Gets the edition with the latest start date belonging to the set.
		/// </summary>
		public DataRow GetNewestEdition(int defaultBreakSetID)
		{
			// Sorted by START_DATE descending, so the first row is the edition that starts latest.
			DataRow[] editions = Select(string.Format("{0} = {1}", SET_ID_FIELD, defaultBreakSetID),
				string.Format("{0} DESC", START_DATE_FIELD));

			if (editions.Length > 0)
				return editions[0];
			else
				return null;
		}


		/// <summary>
		/// Formats "start - end" with short dates. A null end, or an end equal to
		/// DateTime.MaxValue, prints "...", as in "start - ...".
		/// </summary>
		public static string GetEditionText(DataRow edition)
		{
			DateTime startDate = (DateTime)edition[START_DATE_FIELD];
			DateTime endDate = (edition[END_DATE_FIELD] == DBNull.Value) ? 
				DateTime.MaxValue :
				(DateTime)edition[END_DATE_FIELD];

			return string.Format("{0} - {1}",
				startDate.ToShortDateString(),
				(endDate == DateTime.MaxValue)?
					"..." :
					endDate.ToShortDateString());
		}


		public DataRow[] GetSetRows(int setID)
		{
			return Select(string.Format("{0} = {1}", SET_ID_FIELD, setID),
				string.Format("{0} ASC", START_DATE_FIELD));
		}


		public DataRow GetEdition(int setID, DateTime date)
		{
			// Passing the same date as both bounds selects the editions in force on that day. The
			// earliest-starting one is returned, or null if there is none.
			DataRow[] rows = GetSetRows(setID, date, date);
			
			if (rows.Length > 0)
				return rows[0];
			else
				return null;
		}


		/// <summary>
		/// Returns the set's editions that overlap the inclusive range: an edition is kept when it
		/// ends on or after startDate (or has no end) and starts on or before endDate. The
		/// parameters are cut to yyyy-MM-dd, so their time of day is ignored. Example: with
		/// editions running from day 1 to day 10 and from day 11 onward, a range of day 12 to day
		/// 15 keeps only the second.
		/// </summary>
		public DataRow[] GetSetRows(int setID, DateTime startDate, DateTime endDate)
		{
			return Select(string.Format("{0} = {1} AND ({2} >= '{3}' OR {2} IS Null) AND {4} <= '{5}'",
				SET_ID_FIELD, setID,
				END_DATE_FIELD, startDate.ToString("yyyy-MM-dd"),
				START_DATE_FIELD, endDate.ToString("yyyy-MM-dd")),
			string.Format("{0} ASC", START_DATE_FIELD));
		}


		/// <summary>
		/// Maps the ID of each row added since the last AcceptChanges to that row; modified,
		/// unchanged and deleted rows are not included.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();
			DataRow[] rows = Select(null, null, DataViewRowState.Added);
			foreach(DataRow row in rows)
			{
				// If the row state is added, the original value is not available
				int id = (int)row[EDITION_ID_FIELD];
				newRowTable.Add(id, row);
			}

			return newRowTable;			
		}


		public void UpdateDefaultBreakSetIDs(Hashtable newDefaultBreakSetTable)
		{
			DataHelper.ReplaceIDs(this, newDefaultBreakSetTable, SET_ID_FIELD);
		}


		public static DatePeriod GetEditionDatePeriod(DataRow editionRow)
		{
			// Missing dates widen the period: a null start becomes DateTime.MinValue and a null
			// end becomes DateTime.MaxValue.
			DateTime startDate = DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime endDate = DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);
			
			return new DatePeriod(startDate, endDate);
		}


		/// <summary>
		/// Writes one element with the edition's dates and description, followed by its break
		/// definitions as child elements. The edition and set IDs are not written, so the nesting
		/// carries the link.
		/// </summary>
		public static void EncodeAsXml(DataRow row, DefaultBreakDefs defaultBreakDefs, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			int editionID = (int)row[EDITION_ID_FIELD];
			DataRow[] breakDefRows = defaultBreakDefs.GetEditionRows(editionID);
			foreach(DataRow breakDefRow in breakDefRows)
			{
				DefaultBreakDefs.EncodeAsXml(breakDefRow, ref xmlWriter);
			}
		
			xmlWriter.WriteEndElement();
		}


		public void LoadFromXml(XmlNode node, int defaultBreakSetID, ref DefaultBreakDefs defaultBreakDefs)
		{
			// NewRow already assigns the next auto-increment EDITION_ID, so the ID can be read
			// before the row is added and passed to each child break definition.
			DataRow row = NewRow();
			
			row[SET_ID_FIELD] = defaultBreakSetID;
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref row);			
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref row);			
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);			

			int editionID = (int)row[EDITION_ID_FIELD];
			Rows.Add(row);

			foreach(XmlNode childNode in node.ChildNodes)
			{
				defaultBreakDefs.LoadFromXml(childNode, editionID);
			}
		}
	}
}
