using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Valid rule set editions table.
	/// </summary>
	[DesignerCategory("Code")]
	public class ValidRuleSetEditions : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME		= "VALID_RULE_SET_EDITIONS";
		// Column names
		public const string EDITION_ID_FIELD	 	=  "EDITION_ID";
		/// <summary>
		/// SET_ID groups the editions of one rule set. Each row is one dated edition of that set.
		/// </summary>
		public const string SET_ID_FIELD		 	=  "SET_ID";
		public const string START_DATE_FIELD	 	=  "START_DATE";
		public const string END_DATE_FIELD	 		=  "END_DATE";
		public const string DESCRIPTION_FIELD 		=  "DESCRIPTION";
		#endregion		// Constants

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public ValidRuleSetEditions()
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
			DataColumn idCol = Columns.Add(EDITION_ID_FIELD, typeof(int));
			idCol.AllowDBNull = false;
			idCol.AutoIncrement = true;
			idCol.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idCol };
			DataColumn setIDCol=Columns.Add(SET_ID_FIELD, typeof(int));
			setIDCol.AllowDBNull = false;
			DataColumn startCol=Columns.Add(START_DATE_FIELD, typeof(DateTime));
			startCol.AllowDBNull = false;
			DataColumn endCol=Columns.Add(END_DATE_FIELD, typeof(DateTime));
			DataColumn descrCol=Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}

		/// <summary>
		/// Delete a set by set ID and all rules that reference the set.
		/// </summary>
		public void DeleteSet(int setID, ValidRuleDefs rules)
		{
			// Each edition of the set is deleted together with the rule defs that belong to its
			// own edition ID.
			DataRow[] setRows=Select($"{SET_ID_FIELD} = {setID}");
			foreach(DataRow setRow in setRows)
			{
				// Get the edition ID
				int editionID=(int) setRow[EDITION_ID_FIELD];
				// First delete the rule set
				setRow.Delete();
				// And then delete all rules that use the set
				rules.DeleteEdition(editionID);
			}
		}


		/// <summary>
		/// Retrieve the latest edition of a rule set.
		/// </summary>
		public DataRow GetNewestEdition(int ruleSetID)
		{
			// The edition with the latest start comes first. This may be a future edition rather
			// than the one in force today.
			DataRow[] editions=this.Select($"{SET_ID_FIELD} = {ruleSetID}",
					START_DATE_FIELD+" DESC");
			if (editions.Length>0)
				return editions[0];
			else
				return null;
		}


		/// <summary>
		/// Retrieve the current edition row for a rule set.
		/// </summary>
		public DataRow GetCurrentEdition(int ruleSetID)
		{
			// An edition is current when today lies within its start and end, both inclusive, or
			// when it has no end. If several match, the first in table order is returned, since no
			// sort is given.
			DataRow[] editions=this.Select(
				$"{SET_ID_FIELD} = {ruleSetID} AND " +
				$"{START_DATE_FIELD} <= '{DateTime.Today.ToString("yyyy-MM-dd")}' AND " +
				$"({END_DATE_FIELD} IS NULL OR {END_DATE_FIELD} >= '{DateTime.Today.ToString("yyyy-MM-dd")}')");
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
			DateTime editionEnd=(edition[END_DATE_FIELD]==DBNull.Value)? DateTime.MaxValue : (DateTime) edition[END_DATE_FIELD];
			return $"{editionStart.ToShortDateString()} - {(editionEnd==DateTime.MaxValue ? "..." : editionEnd.ToShortDateString())}";
		}



		/// <summary>
		/// Retrieve all editions for the given rule set.
		/// </summary>
		public DataRow[] GetSetRows(int ruleSetID)
		{
			// Editions are returned in start-date order, which is also the order in which they are
			// written to XML.
			return Select($"{SET_ID_FIELD} = {ruleSetID}",
						$"{START_DATE_FIELD} ASC");
		}


		/// <summary>
		/// Get the rule set edition for the specified date.
		/// </summary>
		public DataRow GetEdition(int ruleSetID, DateTime date)
		{
			// For a single date this returns the matching edition with the earliest start, or null
			// if there is none.
			DataRow[] editions=GetSetRows(ruleSetID, date, date);
			if (editions.Length>0)
				return editions[0];
			else
				return null;
		}

		/// <summary>
		/// Get all rule set editions that overlap the given start and end date.
		/// </summary>
		public DataRow[] GetSetRows(int ruleSetID, DateTime startDate, DateTime endDate)
		{
			// This is the same inclusive overlap test as for holiday editions, limited to one rule
			// set. A null END_DATE is open-ended.
			return Select(
				$"{SET_ID_FIELD} = {ruleSetID} AND " +
				$"({END_DATE_FIELD} >= '{startDate.ToString("yyyy-MM-dd")}' OR {END_DATE_FIELD} IS Null) " +
				$"AND {START_DATE_FIELD} <= '{endDate.ToString("yyyy-MM-dd")}'",
				$"{START_DATE_FIELD} ASC");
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
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach(DataRow newRow in newRows)
			{
				int originalID=(int) newRow[EDITION_ID_FIELD];
				// The key is the ID generated before the merge, so that references to it can be
				// replaced with the new row's ID.
				newRowTable.Add(originalID, newRow);
			}

			return newRowTable;
		}


		/// <summary>
		/// Given a table of rule set ID pairs, replace old IDs with new.
		/// </summary>
		public void UpdateRuleSetIDs(Hashtable newRuleSetTable)
		{
			// SET_ID values that appear as keys in the table are replaced with their paired
			// values, so that the editions follow their renumbered rule sets.
			DataHelper.ReplaceIDs(this, newRuleSetTable, SET_ID_FIELD);
		}

		#endregion		// Merge functionality

		#region Static methods
		/// <summary>
		/// Retrieve a DatePeriod that represents the edition given by the edition data row.
		/// </summary>
		public static DatePeriod GetEditionDatePeriod(DataRow editionRow)
		{
			// Null dates become MinValue or MaxValue, so an edition without an end covers every
			// later date.
			DateTime startDate=DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime endDate=DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);
			return new DatePeriod(startDate, endDate);
		}
		#endregion		// Static methods

		#region Xml encoding
		public static void EncodeAsXml(DataRow row, ValidRuleDefs ruleDefs, ref XmlWriter xmlWriter)
		{
			// Open edition element
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			// Encode edition fields
			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			// Look up rule def rows
			int editionID=(int) row[EDITION_ID_FIELD];
			DataRow[] defRows=ruleDefs.GetEditionRows(editionID);

			// Encode def rows
			foreach(DataRow defRow in defRows)
				ValidRuleDefs.EncodeAsXml(defRow, ref xmlWriter);

			// Close edition element
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// The set ID comes from the caller, because the edition element is nested under its rule
		/// set and does not carry the ID itself.
		/// </summary>
		public void LoadFromXml(XmlNode node, int validRuleSetID, ref ValidRuleDefs ruleDefs)
		{
			// Parse edition values
			DataRow row=NewRow();
			row[SET_ID_FIELD]=validRuleSetID;
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref row);
			// The edition ID is the one generated by NewRow, not a value from the XML, so the rule
			// defs loaded below attach to this new edition.
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);

			// Get edition ID for rule defs
			int editionID=(int) row[EDITION_ID_FIELD];

			// Add row
			Rows.Add(row);

			// Load in rule defs
			foreach(XmlNode childNode in node.ChildNodes)
				ruleDefs.LoadFromXml(childNode, editionID);
		}
		#endregion		// Xml encoding
	}
}
