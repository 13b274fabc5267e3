using System;
using System.Data;
using System.Collections;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Datatable descriptor for the RuleSetEditions.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class RuleSetEditions : DataTable
	{
		#region Public constructors

		/// <summary>
		/// Creates the table with its columns.
		/// </summary>
		public RuleSetEditions()
		{
			buildTable();
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Every edition of the set is marked deleted, and its rules are removed through RuleDefs
		/// using the same edition ID.
		/// </summary>
		public void DeleteSet(int setID, RuleDefs rules)
		{
			// Select skips rows that are already deleted, so calling this twice does nothing the
			// second time.
			DataRow[] rows = Select(string.Format("{0} = {1}", SET_ID_FIELD, setID));
			foreach (DataRow row in rows)
			{
				// The ID is read before Delete. Once a row is deleted, its current values cannot
				// be read.
				int editionID = (int) row[EDITION_ID_FIELD];
				row.Delete();
				rules.DeleteEdition(editionID);
			}
		}

		public DataRow GetNewestEdition(int ruleSetID)
		{
			// Sorting by start date in descending order puts the edition that starts latest first.
			// An unknown set gives null.
			DataRow[] editionDates = Select(string.Format("{0} = {1}", SET_ID_FIELD, ruleSetID), string.Format("{0} DESC", START_DATE_FIELD));
			if (editionDates.Length > 0)
				return editionDates[0];
			return null;
		}

		public static string GetEditionText(DataRow edition)
		{
			// The start date is required by the schema. A null end date means the edition is
			// open-ended and is shown as "...". For example, it might read "1/1/2020 - ...".
			DateTime startDate = (DateTime) edition[START_DATE_FIELD];
			DateTime endDate = edition[END_DATE_FIELD] == DBNull.Value ? DateTime.MaxValue : (DateTime) edition[END_DATE_FIELD];
			return string.Format("{0} - {1}", startDate.ToShortDateString(), 
				endDate == DateTime.MaxValue ? "..." : endDate.ToShortDateString());
		}

		/// <summary>
		/// A set's editions are returned in order of start date, oldest first.
		/// </summary>
		public DataRow[] GetSetRows(int ruleSetID)
		{
			return Select(string.Format("{0} = {1}", SET_ID_FIELD, ruleSetID), string.Format("{0} ASC", START_DATE_FIELD));
		}

		/// <summary>
		/// Passing the same date as both ends returns the editions that contain that day. When
		/// editions overlap, the one with the earliest start wins.
		/// </summary>
		public DataRow GetEdition(int ruleSetID, DateTime date)
		{
			DataRow[] rows = GetSetRows(ruleSetID, date, date);
			// Use first row? If multiple are found they are likely to be very confused...
			if (rows.Length > 0)
				return rows[0];
			return null;
		}

		/// <summary>
		/// For example, for the range March 1 to March 31, an edition running February 1 to March 5
		/// matches, and so does one starting March 20 with no end date. One starting April 1 does
		/// not. Dates are compared as yyyy-MM-dd literals.
		/// </summary>
		public DataRow[] GetSetRows(int ruleSetID, DateTime startDate, DateTime endDate)
		{
			// A row interval is overlapping a date interval when:
			// 1) The start date of row <= date.end and (row interval is unlimited (end date of row is null)
			// or the end date of the row >= the date.start). (still need to check row is right set).
			return Select(string.Format("{0} = {1} AND ({2} >= '{3}' OR {2} IS Null) AND {4} <= '{5}'", new object[] { 
						 SET_ID_FIELD, ruleSetID, END_DATE_FIELD, startDate.ToString("yyyy-MM-dd"), START_DATE_FIELD, endDate.ToString("yyyy-MM-dd") }), 
						 string.Format("{0} ASC", START_DATE_FIELD));
		}

		/// <summary>
		/// Only rows in Added state are collected, keyed by their temporary edition ID. After the
		/// database has assigned real IDs, this map can drive ReplaceIDs.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();
			DataRow[] changeRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in changeRows)
			{
				int ruleID = (int) row[EDITION_ID_FIELD];
				newRowTable.Add(ruleID, row);
			}
			return newRowTable;
		}

		/// <summary>
		/// The map must key old set IDs to rows that hold the new ID in their own SET_ID column,
		/// because the same column name is used on both sides.
		/// </summary>
		public void UpdateRuleSetIDs(Hashtable newRuleSetTable)
		{
			DataHelper.ReplaceIDs(this, newRuleSetTable, SET_ID_FIELD);
		}

		#endregion

		#region Static public methods

		/// <summary>
		/// Gets a DatePeriod object from an edition row.
		/// </summary>
		public static DatePeriod GetEditionDatePeriod(DataRow editionRow)
		{
			// A missing start date becomes MinValue and a missing end date becomes MaxValue, so an
			// open-ended edition covers every later date.
			DateTime startDate = DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime endDate = DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);
			return new DatePeriod(startDate, endDate);
		}

		#endregion

		#region Xml encode methods

		/// <summary>
		/// The edition is written as one element holding its dates, description and a nested
		/// element for each rule. The edition ID is not written, because LoadFromXml assigns a
		/// fresh one.
		/// </summary>
		public static void EncodeAsXml(DataRow row, RuleDefs ruleDefs, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
			// The edition ID is read only to find its rules. The IDs themselves never appear in
			// the XML.
			int editionID = (int) row[EDITION_ID_FIELD];
			DataRow[] rows = ruleDefs.GetEditionRows(editionID);
			foreach (DataRow editionRow in rows)
				RuleDefs.EncodeAsXml(editionRow, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, int ruleSetID, ref RuleDefs ruleDefs)
		{
			// NewRow already assigns the next auto-increment edition ID. That is why the ID can be
			// read before the row is added.
			DataRow row = NewRow();
			row[SET_ID_FIELD] = ruleSetID;
			// START_DATE does not allow DBNull, so Rows.Add throws if the node has no start date
			// attribute.
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);

			// The child rules are attached to the new local edition ID, not to whatever ID the
			// edition had when it was exported.
			int editionID = (int) row[EDITION_ID_FIELD];
			Rows.Add(row);
			// Now it is time to import embedded rules...
			foreach (XmlNode subNode in node.ChildNodes)
				ruleDefs.LoadFromXml(subNode, editionID);
		}

		#endregion

		#region Private methods

		/// <summary>
		/// Builds the RuleSetEditionss table.
		/// </summary>
		private void buildTable()
		{
			// TableName + Columns
			TableName = TABLE_NAME;
			// EDITION_ID is a non-null auto-increment key starting at 1, so new editions get local
			// IDs that the database can replace later.
			DataColumn editionIDColumn = Columns.Add(EDITION_ID_FIELD, typeof(int));
			editionIDColumn.AllowDBNull = false;
			editionIDColumn.AutoIncrement = true;
			editionIDColumn.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { editionIDColumn };
			DataColumn setIDColumn = Columns.Add(SET_ID_FIELD, typeof(int));
			setIDColumn.AllowDBNull = false;
			// Every edition must have a start date, while END_DATE may be null to mean an
			// open-ended edition.
			DataColumn from = Columns.Add(START_DATE_FIELD, typeof(DateTime));
			from.AllowDBNull = false;
			Columns.Add(END_DATE_FIELD, typeof(DateTime));
			Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}

		#endregion

		#region Constants

		/// <summary>
		/// Name of table.
		/// </summary>
		public const string TABLE_NAME = "RULE_SET_EDITIONS";
		/// <summary>
		///  Column EDITION_ID.
		/// </summary>
		public const string EDITION_ID_FIELD = "EDITION_ID";
		/// <summary>
		///  Column SET_ID.
		/// </summary>
		public const string SET_ID_FIELD = "SET_ID";
		/// <summary>
		///  Column START_DATE.
		/// </summary>
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		/// <summary>
		///  Column DESCRIPTION.
		/// </summary>
		public const string DESCRIPTION_FIELD = "DESCRIPTION";

		#endregion

	}

}
