/*
 * Defines an in-memory table of absence alarm definitions and the helpers that query, display,
 * delete and move its rows through XML. Each row is tied to an absence reason by REASON_ID. The
 * constructor builds the schema. Rows then come from LoadFromXml or from callers, are read by
 * GetReasonRows and GetAlarmText, and are written out one at a time by EncodeAsXml. The XML form
 * carries neither ID nor REASON_ID, so the reason ID is supplied again at load time and ID is
 * regenerated.
 */
using System;
using System.Collections;
using System.Data;
using System.Xml;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Typed class.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class AbsenceAlarmDefs :	DataTable
	{
		public const string TABLE_NAME = "ABSENCE_ALARM_DEFS";
		public const string ID_FIELD = "ID";
		public const string REASON_ID_FIELD = "REASON_ID";
		public const string MESSAGE_FIELD = "MESSAGE";
		public const string PERIODS_FIELD = "PERIODS"; 
		public const string PERIOD_TYPE_FIELD = "PERIOD_TYPE"; 
		public const string DIRECTION_FIELD = "DIRECTION";
		public const string FROM_POINT_FIELD = "FROM_POINT";
		public const string DATE_FROM_MIN_FIELD = "DATE_FROM_MIN"; 
		public const string DATE_FROM_MAX_FIELD = "DATE_FROM_MAX"; 
		public const string DATE_TO_MIN_FIELD = "DATE_TO_MIN";
		public const string DATE_TO_MAX_FIELD = "DATE_TO_MAX";

		public AbsenceAlarmDefs()
		{
			buildTable();
		}

		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn col;
			// ID is the primary key and auto-increments from 1, so NewRow fills it in and callers
			// never set it. The four DATE_* columns are the only nullable ones.
			col = Columns.Add(ID_FIELD, typeof(Int32));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { col };
			Columns.Add(REASON_ID_FIELD, typeof(Int32)).AllowDBNull = false;
			Columns.Add(MESSAGE_FIELD, typeof(string)).AllowDBNull = false;
			// PERIODS is a Byte column, so it holds counts from 0 to 255 only.
			Columns.Add(PERIODS_FIELD, typeof(Byte)).AllowDBNull = false;
			Columns.Add(PERIOD_TYPE_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(DIRECTION_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(FROM_POINT_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(DATE_FROM_MIN_FIELD, typeof(DateTime));
			Columns.Add(DATE_FROM_MAX_FIELD, typeof(DateTime));
			Columns.Add(DATE_TO_MIN_FIELD, typeof(DateTime));
			Columns.Add(DATE_TO_MAX_FIELD, typeof(DateTime));
		}

		public void UpdateReasonIDs(Hashtable newAbsenceReasonTable)
		{
			DataHelper.ReplaceIDs(this, newAbsenceReasonTable, REASON_ID_FIELD, ID_FIELD);
		}

		public static string GetAlarmText(DataRow alarmDefRow)
		{
			// Each enum column is read through DataHelper.ToEnum with an Unknown value passed as
			// the fallback. The text is the period count, then the translation of "IN" plus the
			// period type, then the translated direction and from point in lower case, then a
			// colon and the message, e.g. "3 <period type> <direction> <from point>: <message>".
			AbsenceAlarmPeriodType periodType =  (AbsenceAlarmPeriodType)DataHelper.ToEnum(alarmDefRow[PERIOD_TYPE_FIELD], typeof(AbsenceAlarmPeriodType),
				AbsenceAlarmPeriodType.Unknown);

            AbsenceAlarmDirection direction = (AbsenceAlarmDirection)DataHelper.ToEnum(alarmDefRow[DIRECTION_FIELD], typeof(AbsenceAlarmDirection),
				AbsenceAlarmDirection.Unknown);

            AbsenceAlarmFromPoint fromPoint = (AbsenceAlarmFromPoint)DataHelper.ToEnum(alarmDefRow[FROM_POINT_FIELD], typeof(AbsenceAlarmFromPoint),
				AbsenceAlarmDirection.Unknown);

            return string.Format("{0} {1} {2} {3}: {4}",
				alarmDefRow[PERIODS_FIELD],
				CommonFunctions.Translate("IN" + periodType.ToString()),
				CommonFunctions.Translate(direction.ToString()).ToLower(),
				CommonFunctions.Translate(fromPoint.ToString()).ToLower(),
				alarmDefRow[MESSAGE_FIELD]);
		}

		public DataRow[] GetReasonRows(int reasonID)
		{
			// The reason ID is formatted as a plain integer, so the filter expression needs no
			// quoting.
			return Select(string.Format("{0} = {1}", REASON_ID_FIELD, reasonID));
		}

		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// ID and REASON_ID are not written, so LoadFromXml must be given the reason ID to
			// restore the link.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, MESSAGE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, PERIODS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PERIOD_TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DIRECTION_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FROM_POINT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, DATE_FROM_MIN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, DATE_FROM_MAX_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, DATE_TO_MIN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, DATE_TO_MAX_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, int reasonID)
		{
			// NewRow already assigns a fresh auto-increment ID; the reasonID argument supplies the
			// link that the XML does not carry.
			DataRow newRow = NewRow();
			newRow[REASON_ID_FIELD] = reasonID;
			DataHelper.ReadXmlString(node, MESSAGE_FIELD, ref newRow);
			DataHelper.ReadXmlByte(node, PERIODS_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, PERIOD_TYPE_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, DIRECTION_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, FROM_POINT_FIELD, ref newRow);
			DataHelper.ReadXmlDate(node, DATE_FROM_MIN_FIELD, ref newRow);
			DataHelper.ReadXmlDate(node, DATE_FROM_MAX_FIELD, ref newRow);
			DataHelper.ReadXmlDate(node, DATE_TO_MIN_FIELD, ref newRow);
			DataHelper.ReadXmlDate(node, DATE_TO_MAX_FIELD, ref newRow);
			Rows.Add(newRow);
		}

		public void DeleteReasonRows(int reasonID)
		{
			DataRow[] rows = Select(string.Format("{0} = {1}", REASON_ID_FIELD, reasonID));
			foreach(DataRow row in rows)
			{
				// Delete marks existing rows as deleted, and rows added since the last
				// AcceptChanges are removed outright. Looping over the Select array rather than
				// Rows keeps the loop valid while rows change state.
				row.Delete();
			}
		}

	}
}
