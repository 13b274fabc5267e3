/*
 * Stores salary period set definitions, keyed by an auto-increment SET_ID. Each has a name and
 * description plus export settings: export file, file name format, their lock flags, and XML
 * schema and email options. Static helpers read these settings from a row, treating nulls as no
 * file, no lock or off. XML export writes a set followed by its SalaryPeriods rows as child
 * elements, and import rebuilds the set and loads each child with the new set's ID.
 */
using System;
using System.Collections;
using System.Data;
using System.Xml;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class SalaryPeriodSets : DataTable
	{
		public const string TABLE_NAME					= "SALARY_PERIOD_SETS";

		public const string SET_ID_FIELD				= "SET_ID";
		public const string NAME_FIELD					= "NAME";
		public const string DESCRIPTION_FIELD			= "DESCRIPTION";
		public const string EXPORT_FILE_ID_FIELD		= "EXPORT_FILE_ID";
		public const string FILE_NAME_FORMAT_FIELD		= "FILE_NAME_FORMAT";
		public const string LOCK_FILE_FIELD				= "LOCK_FILE";
		public const string LOCK_FILE_NAME_FIELD		= "LOCK_FILE_NAME";
		public const string EXPORT_XML_WITH_SCHEMA_FIELD= "EXPORT_XML_WITH_SCHEMA";
		public const string SEND_EMAIL_FIELD			= "SEND_EMAIL";
		public const string EMAIL_ADDRESS_FIELD			= "EMAIL_ADDRESS";

		public SalaryPeriodSets()
		{
			buildTable();
		}


		private void buildTable()
		{
			TableName = TABLE_NAME;
			
			DataColumn primaryKey = Columns.Add(SET_ID_FIELD, typeof(int));
				primaryKey.AllowDBNull = false;				// Primary keys must not allow NULLs
				primaryKey.AutoIncrement = true;			// The primary key should auto-increment
				primaryKey.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{primaryKey};
			
			Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false; 
			Columns.Add(DESCRIPTION_FIELD, typeof(string)); 
			Columns.Add(EXPORT_FILE_ID_FIELD, typeof(int)); 
			Columns.Add(FILE_NAME_FORMAT_FIELD, typeof(string)); 
			Columns.Add(LOCK_FILE_FIELD, typeof(bool)); 
			Columns.Add(LOCK_FILE_NAME_FIELD, typeof(bool)); 
			Columns.Add(EXPORT_XML_WITH_SCHEMA_FIELD, typeof(bool)); 
			Columns.Add(SEND_EMAIL_FIELD, typeof(bool)); 
			Columns.Add(EMAIL_ADDRESS_FIELD, typeof(string)); 
		}


		/// <summary>
		/// Maps the ID of each row added since the last AcceptChanges to that row; rows in other
		/// states are left out.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();
			DataRow[] rows = Select(null, null, DataViewRowState.Added);
			foreach(DataRow row in rows)
			{
				// If the row state is added, the original value is not available
				int id = (int)row[SET_ID_FIELD];
				newRowTable.Add(id, row);
			}

			return newRowTable;			
		}


		public DataView GetSortedView()
		{
			DataView sortedView = new DataView(this);
			sortedView.Sort = NAME_FIELD;

			return sortedView;
		}


		/// <summary>
		/// The file may change when no export file is set (null is read as -1) or when the file is
		/// not locked. For example, file 4 with LOCK_FILE true gives false, while a null LOCK_FILE
		/// counts as unlocked.
		/// </summary>
		public static bool AllowFileChange(DataRow salaryPeriod)
		{
			int fileID = DataHelper.ToInt(salaryPeriod[EXPORT_FILE_ID_FIELD], -1);
			bool fileLock = DataHelper.ToBool(salaryPeriod[LOCK_FILE_FIELD], false);

			return (fileID == -1) || (!fileLock);
		}


		/// <summary>
		/// Same rule for the file name: it can change when no format is set or when LOCK_FILE_NAME
		/// is not true.
		/// </summary>
		public static bool AllowFileNameChange(DataRow salaryPeriod)
		{
			string fileNameFormat = DataHelper.ToString(salaryPeriod[FILE_NAME_FORMAT_FIELD]);
			bool fileNameLock = DataHelper.ToBool(salaryPeriod[LOCK_FILE_NAME_FIELD], false);

			return (fileNameFormat == null) || (!fileNameLock);
		}


		public static bool ShouldExportXmlWithSchema(DataRow salaryPeriod)
		{
			return DataHelper.ToBool(salaryPeriod[EXPORT_XML_WITH_SCHEMA_FIELD], false);
		}


		/// <summary>
		/// The address is returned through the out parameter even when sending is off.
		/// </summary>
		public static bool ShouldSendEmail(DataRow salaryPeriod, out string emailAddress)
		{
			emailAddress = DataHelper.ToString(salaryPeriod[EMAIL_ADDRESS_FIELD]);
			return DataHelper.ToBool(salaryPeriod[SEND_EMAIL_FIELD], false);
		}
		
		
		/// <summary>
		/// IDs are not written. The set's periods come from periods.GetSetRows and are nested
		/// inside the set element, which is how LoadFromXml links them again.
		/// </summary>
		public static void EncodeAsXml(DataRow row, SalaryPeriods periods, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, EXPORT_FILE_ID_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FILE_NAME_FORMAT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, LOCK_FILE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, LOCK_FILE_NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, EXPORT_XML_WITH_SCHEMA_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, SEND_EMAIL_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, EMAIL_ADDRESS_FIELD, ref xmlWriter);
			
			int id = (int)row[SET_ID_FIELD];
			DataRow[] periodRows = periods.GetSetRows(id);
			foreach(DataRow periodRow in periodRows)
			{
				SalaryPeriods.EncodeAsXml(periodRow, ref xmlWriter);
			}

			xmlWriter.WriteEndElement();
		}


		public void LoadFromXml(XmlNode node, ExportFiles exportFiles, ref SalaryPeriods periods)
		{
			DataRow row = NewRow();
			
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);
			DataHelper.ReadXmlInt(node, EXPORT_FILE_ID_FIELD, ref row);
			DataHelper.ReadXmlString(node, FILE_NAME_FORMAT_FIELD, ref row);
			DataHelper.ReadXmlBool(node, LOCK_FILE_FIELD, ref row);
			DataHelper.ReadXmlBool(node, LOCK_FILE_NAME_FIELD, ref row);
			DataHelper.ReadXmlBool(node, EXPORT_XML_WITH_SCHEMA_FIELD, ref row);
			DataHelper.ReadXmlBool(node, SEND_EMAIL_FIELD, ref row);
			DataHelper.ReadXmlString(node, EMAIL_ADDRESS_FIELD, ref row);

			// An export file ID read from the XML must exist in exportFiles by primary key.
			// Otherwise the exception stops the import before this row is added.
			if (row[EXPORT_FILE_ID_FIELD] != DBNull.Value)
			{
				int exportFileID = (int)row[EXPORT_FILE_ID_FIELD];
				if (exportFiles.Rows.Find(exportFileID) == null)
					throw new ApplicationException(string.Format("Missing export file definition {0} in the database", exportFileID));
			}
			
			// NewRow has already assigned the auto-increment SET_ID, so the ID is read before the
			// row is added and is handed to each child period.
			int setID = (int)row[SET_ID_FIELD];
			Rows.Add(row);

			foreach(XmlNode childNode in node.ChildNodes)
			{
				periods.LoadFromXml(childNode, setID);
			}
		}
	}
}
