using System;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Xml;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents the experience table
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class Experience : DataTable
	{
		#region Public Constants

		/// <summary>
		/// Translations of each row are stored in Translations under type EXPERIENCE, keyed by the
		/// row ID as text.
		/// </summary>
		public const string TABLE_NAME = "EXPERIENCE";

		public const string ID_FIELD = "ID";
		public const string NAME_FIELD = "NAME";
		public const string INT_NAME_FIELD = "INT_NAME";


		#endregion
		#region Consructors

		/// <summary>
		/// Creates a new Experience instance.
		/// </summary>

		public Experience()
		{
			buildTable();
		}

		#endregion

		#region Private Functions

		/// <summary>
		/// Builds the Experience Table with columns, primary key and default values.
		/// </summary>
		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn column;
			
			column = Columns.Add(ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] {column};

			column = Columns.Add(NAME_FIELD, typeof(string));
			column.AllowDBNull = false;

			Columns.Add(INT_NAME_FIELD, typeof(string));

		}

		#endregion

		/// <summary>
		/// Rows.Find returns null for an unknown ID, which makes the indexer throw. A null INT_NAME
		/// makes the string cast throw.
		/// </summary>
		public string GetIntName(int experienceID)
		{
			DataRow row = Rows.Find(experienceID);
			return (string) row[INT_NAME_FIELD];
		}

		/// <summary>
		/// Returns null when the employee row has no experience.
		/// </summary>
		public string GetIntName(DataRow employeeExperienceRow)
		{
			if (employeeExperienceRow["EXPERIENCE_ID"] != System.DBNull.Value)
			{
				return GetIntName((int) employeeExperienceRow["EXPERIENCE_ID"]);
			}
			else
			{
				return null;
			}
		}

		public Hashtable GetNewRowTable()
		{
			Hashtable newExperienceTable = new Hashtable();
			
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow originalExperienceRow in newRows)
			{
				int originalExperienceID = (int) originalExperienceRow[ID_FIELD];
				newExperienceTable.Add(originalExperienceID, originalExperienceRow);
			}

			return newExperienceTable;
		}

		/// <summary>
		/// Writes all rows as XML.
		/// </summary>
		/// <param name="translations">The Translations table containing the translations of all rows.</param>
		public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter)
		{
			// To save we must go through all rows manually instead of using 
			// WriteXml since the connection the strings have with
			// the countries translation could become misplaced. 
			foreach (DataRow row in Rows)
			{
				{
					// Deleted rows are skipped because reading their values throws.
					if (row.RowState != DataRowState.Deleted)
					{
						EncodeAsXml(row, translations, ref xmlWriter);
					}
				}
			}
		}

		public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);

			// The ID itself is not written. It only selects the translations to nest inside the
			// element.
			int translationID = (int) row[ID_FIELD];

			DataRow[] experienceTransRows = translations.GetTypeRows(TranslationTypes.EXPERIENCE, translationID.ToString());

			foreach (DataRow transRow in experienceTransRows)
			{
				Translations.EncodeAsXml(transRow, ref xmlWriter);
			}

			xmlWriter.WriteEndElement();
		}

		public void LoadFromXml(XmlNode node, ref Translations translations)
		{
			DataRow row = NewRow();

			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);

			// The auto-increment ID assigned by NewRow is captured before Rows.Add so the nested
			// translations can be keyed to it.
			string experienceIDText = ((int) row[ID_FIELD]).ToString();

			Rows.Add(row);

			foreach (XmlNode child in node.ChildNodes)
			{
				translations.LoadFromXml(child, TranslationTypes.EXPERIENCE, experienceIDText );
			}

			// Set translation and translation type for new experience
			string countryCode = CommonFunctions.GetRunningCultureCountryCode();

			string translation;
			string translationType;
			translations.FindTranslation(TranslationTypes.EXPERIENCE, countryCode, experienceIDText, out translation, out translationType);
			// INT_NAME falls back to NAME when there is no translation for the running culture's
			// country code.
			row[INT_NAME_FIELD] = (translation != null) ? translation : row[NAME_FIELD];
		}
	}
}
