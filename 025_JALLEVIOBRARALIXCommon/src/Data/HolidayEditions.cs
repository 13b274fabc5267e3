using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Holiday editions table.
	/// </summary>
	[DesignerCategory("Code")]
	public class HolidayEditions : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME		= "HOLIDAY_EDITIONS";
		// Column names
		public const string EDITION_ID_FIELD	 	=  "EDITION_ID";
		/// <summary>
		/// Only START_DATE is required; a null END_DATE means the edition has no end.
		/// </summary>
		public const string START_DATE_FIELD	 	=  "START_DATE";
		public const string END_DATE_FIELD	 		=  "END_DATE";
		public const string DESCRIPTION_FIELD 		=  "DESCRIPTION";
		public const string EDITION_TEXT_FIELD 		=  "EDITION_TEXT";
		#endregion		// Constants

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public HolidayEditions()
		{
			buildTable();
		}
		#endregion		// Constructor

		#region Methods
		/// <summary>
		/// Build this table.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			// IDs are generated per table from 1 upwards, and NewRow already assigns one before
			// the row is added.
			DataColumn idCol = Columns.Add(EDITION_ID_FIELD, typeof(int));
			idCol.AllowDBNull = false;
			idCol.AutoIncrement = true;
			idCol.AutoIncrementSeed = 1;
			// The primary key lets Rows.Find look up an edition by ID and rejects duplicate IDs.
			this.PrimaryKey = new DataColumn[] { idCol };
			DataColumn startDateCol=Columns.Add(START_DATE_FIELD, typeof(DateTime));
			startDateCol.AllowDBNull = false;
			// END_DATE allows null, which every query and text in this class reads as an
			// open-ended edition.
			DataColumn endDateCol=Columns.Add(END_DATE_FIELD, typeof(DateTime));
			DataColumn descriptionCol=Columns.Add(DESCRIPTION_FIELD, typeof(string));
			DataColumn editionTextCol=Columns.Add(EDITION_TEXT_FIELD, typeof(string));
		}

		/// <summary>
		/// Retrieve the last added edition (the one with the latest start date). Returns null if no
		/// edition is found.
		/// </summary>
		public DataRow GetNewestEdition()
		{
			// Sorting on START_DATE descending puts the latest start first, whatever the insertion
			// order or ID.
			DataRow[] editions=this.Select(null, $"{START_DATE_FIELD} DESC");

			if (editions.Length>0)
				return editions[0];
			else
				return null;
		}

		/// <summary>
		/// Retrieve a edition text from an edition data row.
		/// </summary>
		/// <returns>
		/// The text of the given edition date row. This is simply start date, '-' and end date in a
		/// string or '...' if there's no end date.
		/// </returns>
		public static string GetEditionText(DataRow edition)
		{
			DateTime editionStart=(DateTime) edition[START_DATE_FIELD];
			// A null end is mapped to DateTime.MaxValue so that one comparison decides between a
			// date and "...". For example, a start of 1 Jan with no end gives "01-01-2024 - ..."
			// in the running culture's short date format.
			DateTime editionEnd=(edition[END_DATE_FIELD]==DBNull.Value)? DateTime.MaxValue : (DateTime) edition[END_DATE_FIELD];
			return $"{editionStart.ToShortDateString()} - {(editionEnd==DateTime.MaxValue ? "..." : editionEnd.ToShortDateString())}";
		}


		/// <summary>
		/// Get the edition that includes the given date.
		/// </summary>
		public DataRow GetEdition(DateTime date)
		{
			// A single-day period selects the editions that contain the date. If editions overlap,
			// the one with the earliest start wins.
			DataRow[] editions=GetPeriodRows(date, date);
			if (editions.Length>0)
				return editions[0];
			else
				return null;
		}

		/// <summary>
		/// Retrieve all editions that overlap the given time-period.
		/// </summary>
		public DataRow[] GetPeriodRows(DateTime startDate, DateTime endDate)
		{
			// Two periods overlap when each one starts on or before the other's end. A null
			// END_DATE counts as no end, so 2024-03-01 with no end matches a query for 2024-05-10
			// to 2024-05-20. Dates are written as yyyy-MM-dd so that the filter does not depend on
			// the culture, and both bounds are inclusive.
			return Select(
				$"({END_DATE_FIELD} >= '{startDate.ToString("yyyy-MM-dd")}' OR {END_DATE_FIELD} IS Null) " +
				$"AND {START_DATE_FIELD} <= '{endDate.ToString("yyyy-MM-dd")}'"
				, $"{START_DATE_FIELD} ASC");
		}


		#endregion		// Methods

		#region Merge functionality
		/// <summary>
		/// Return a hash-table with new rows.
		/// Key = (int) Original ID, Value = (DataRow) New row.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable=new Hashtable();
			// Only rows in the Added state are returned, so rows loaded and then accepted are not
			// included.
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach(DataRow newRow in newRows)
			{
				// The key is the ID that this table generated, which is the one child rows refer
				// to until they are remapped to the new row.
				int originalID=(int) newRow[EDITION_ID_FIELD];
				newRowTable.Add(originalID, newRow);
			}

			return newRowTable;
		}

		#endregion		// Merge functionality

		#region Static methods
		/// <summary>
		/// Retrieve a DatePeriod that represents the edition given by the edition data row.
		/// </summary>
		public static DatePeriod GetEditionDatePeriod(DataRow editionRow)
		{
			// A missing start maps to MinValue and a missing end to MaxValue, so the period is
			// unbounded on that side.
			DateTime startDate=DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime endDate=DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);
			return new DatePeriod(startDate, endDate);
		}
		#endregion		// Static methods

		#region Check and update methods
		/// <summary>
		/// Update the text property (which is based on its dates) of all editions.
		/// </summary>
		public void UpdateEditionTexts()
		{
			// Loop all editions and update text
			foreach(DataRow editionRow in Rows)
			{
				// Save current row state
				DataRowState orgRowState=editionRow.RowState;
				if (orgRowState==DataRowState.Deleted)
					continue;
				// Update text
				editionRow[EDITION_TEXT_FIELD]=GetEditionText(editionRow);
				// If row wasn't changed, we reset it to no changes
				if (orgRowState==DataRowState.Unchanged)
					editionRow.AcceptChanges();
			}
		}
		#endregion		// Check and update methods

		#region Xml encoding
		public static void EncodeAsXml(DataRow row, Holidays holidays, ref XmlWriter xmlWriter)
		{
			// Open edition element
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			// Encode edition fields
			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			// Holiday rows are written as child elements, which LoadFromXml reads back as the
			// edition's holidays.
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, EDITION_TEXT_FIELD, ref xmlWriter);

			// Look up holiday rows
			int editionID=(int) row[EDITION_ID_FIELD];
			DataRow[] holidayRows=holidays.GetEditionRows(editionID);

			// Encode holiday rows
			foreach(DataRow holidayRow in holidayRows)
				Holidays.EncodeAsXml(holidayRow, ref xmlWriter);

			// Close edition element
			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, ref Holidays holidays)
		{
			// Parse edition values
			DataRow row=NewRow();
			// The edition ID is not read from the XML. The row keeps the new ID generated by
			// NewRow, and the holidays are linked to that ID.
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);
			DataHelper.ReadXmlString(node, EDITION_TEXT_FIELD, ref row);

			// Get edition ID for holidays
			int editionID=(int) row[EDITION_ID_FIELD];

			// Add row
			Rows.Add(row);

			// Load in holidays
			foreach(XmlNode childNode in node.ChildNodes)
				holidays.LoadFromXml(childNode, editionID);
		}
		#endregion		// Xml encoding
	}
}
