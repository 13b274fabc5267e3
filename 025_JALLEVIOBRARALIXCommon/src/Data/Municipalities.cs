using System;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class Municipalities : DataTable
	{
		#region public members

		#region defining constants

		/// <summary>
		/// Constant for getting and setting the name of the MUNICIPALITIES table
		/// </summary>
		public const string TABLE_NAME = "MUNICIPALITIES";
		/// <summary>
		/// Constant for getting and setting the MUNICIPAL_ID field of the MUNICIPALITIES table
		/// </summary>
		public const string MUNICIPAL_ID_FIELD = "MUNICIPAL_ID";
		/// <summary>
		/// Constant for getting and setting the MUNICIPAL_NAME field of the MUNICIPALITIES table
		/// </summary>
		public const string MUNICIPAL_NAME_FIELD = "MUNICIPAL_NAME";
		/// <summary>
		/// Constant for getting and setting the COST_PERCENTAGE field of the MUNICIPALITIES table
		/// </summary>
		public const string COST_PERCENTAGE_FIELD = "COST_PERCENTAGE";
		#endregion
		
		#region constructor



		/// <summary>
		/// Constructor for Municipalities. Calls the buildTable-method.
		/// </summary>
		public Municipalities()
		{
			this.buildTable();
		}
		#endregion


		#region method for initial building the table and it's columns' information
		private void buildTable()
		{
			// set table's name
			TableName=TABLE_NAME;
			// define id column, set it as the only primary key, make it an auto increment column
			DataColumn idColumn = this.Columns.Add(MUNICIPAL_ID_FIELD, typeof (Int32));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;
			// The id is the only key and increments from 1; rows loaded from XML get their id here
			// because the id is never written to XML.
			this.PrimaryKey = new DataColumn[]{idColumn};
			Columns.Add(MUNICIPAL_NAME_FIELD, typeof (String)).AllowDBNull = false;
			Columns.Add(COST_PERCENTAGE_FIELD, typeof (Decimal)).AllowDBNull = false;
		}
		#endregion


		#region public methods

		/// <summary>
		/// Gets an empty not yet added row to the table, the columns need only to be set the appropiate data.
		/// Uses the NewRow method which according to its documentation must first have the Row.ItemArray 
		/// property set before adding the Row to the DataTable's Rows.
		/// </summary>
		/// <returns>The empty DataRow</returns>
		public DataRow GetEmptyRow()
		{
			DataRow newRow;
			newRow = this.NewRow();
			// Values follow column order: id, name, cost percentage. -1 is set explicitly over the
			// auto-increment value, so adding two such rows without changing the id breaks the
			// primary key.
			newRow.ItemArray = new Object[] {-1, "", 0};
			return newRow;
		} // existing method GetEmptyRow

		public void EncodeAsXml(ref XmlWriter xmlWriter)
		{
			foreach(DataRow row in this.Rows)
			{
				// Deleted rows are skipped, since reading their fields would throw.
				if(row.RowState!=DataRowState.Deleted)
				{
					EncodeAsXml(row, ref xmlWriter);
				}
			}
		}//EncodeAsXml

		/// <summary>
		/// Only name and cost percentage are written; the id is left out and is assigned again on
		/// load.
		/// </summary>
		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, MUNICIPAL_NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDecimal(row, COST_PERCENTAGE_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Each call adds one new row per XML node, so loading the same XML twice gives duplicate
		/// names with different ids.
		/// </summary>
		public void LoadFromXml(System.Xml.XmlNode node)
		{
			DataRow newRow = this.NewRow();			
			DataHelper.ReadXmlString(node, MUNICIPAL_NAME_FIELD, ref newRow);
			DataHelper.ReadXmlDecimal(node, COST_PERCENTAGE_FIELD, ref newRow);
			this.Rows.Add(newRow);
		}//LoadFromXml

		#endregion

		#endregion
	}// existing class Municipalities
}//namespace
