/*
 * Holds skills as an in-memory table and moves them to and from XML together with their
 * translations. Unlike payment rules, the ID is written and read back. Translation rows are found
 * or stored under the SKILL type and the skill ID as a string. On load the row is added first,
 * then its child nodes go to the Translations table. Only after that is INT_NAME filled from the
 * translation for the running culture's country code, falling back to NAME.
 */
using System;
using System.Collections;
using System.Xml;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
    public class Skills : DataTable
    {
        public const string TABLE_NAME = "SKILLS";
        public const string ID_FIELD = "ID";
        public const string NAME_FIELD = "NAME";
        public const string INT_NAME_FIELD = "INT_NAME";

        public Skills()
		{
            buildTable();
		}

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            DataColumn columnID = this.Columns.Add(ID_FIELD, typeof (Int32));
            columnID.AllowDBNull = false;
            // With seed 1 the first row added gets ID 1; a row loaded from XML keeps the ID it was
            // saved with, which shift role skills refer to.
            columnID.AutoIncrement = true;
            columnID.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[] { columnID };
            
            this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
            this.Columns.Add(INT_NAME_FIELD, typeof(string));
         }


        /// <summary>
        /// Returns only rows in the Added state, created since the last AcceptChanges, keyed by
        /// their int ID. The primary key keeps these IDs unique, so Hashtable.Add meets no
        /// duplicate. Right after AcceptChanges the table is empty.
        /// </summary>
        public Hashtable GetNewRowTable()
        {
            Hashtable ht = new Hashtable();
            DataRow[] rows = this.Select(null, null, DataViewRowState.Added);
            foreach (DataRow row in rows)
            {
                int ID = (int)row[ID_FIELD]; 
                ht.Add(ID, row);
            }
            return ht;
        }


        /// <summary>
        /// Encodes this table as XML
        /// </summary>
        public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter)
        {
            foreach(DataRow row in this.Rows)
            {
                if( row.RowState != DataRowState.Deleted)
                {
                    EncodeAsXml(row, translations, ref xmlWriter);
                }
            }
        }
        
        /// <summary>
        /// INT_NAME is not written; LoadFromXml derives it again from the translations.
        /// </summary>
        public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter)
        {
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
            DataHelper.WriteXmlInt(row, ID_FIELD, ref xmlWriter);

			// Write the translation information
            int skillID = (int)row[Skills.ID_FIELD];
            DataRow[] translationRows = translations.GetTypeRows(TranslationTypes.SKILL, skillID.ToString());
            foreach (DataRow translationRow in translationRows)
			{
				Translations.EncodeAsXml(translationRow, ref xmlWriter);
			}


			xmlWriter.WriteEndElement();
        }

        public void LoadFromXml(XmlNode node, ref Translations translations)
        {
            DataRow newRow = this.NewRow();

            DataHelper.ReadXmlString(node, NAME_FIELD, ref newRow);
            DataHelper.ReadXmlInt(node, ID_FIELD, ref newRow);

            // The ID is the saved one, or the next auto-increment value NewRow assigned when the
            // XML has none; this is the same key the translations are stored under.
            string skillID = ((int)newRow[ID_FIELD]).ToString();
            
            // Adding the row before the translations are read means a saved ID that is already
            // taken throws a ConstraintException here, before any translation is stored.
            this.Rows.Add(newRow);


            // Read in the translations
            foreach (XmlNode childNode in node.ChildNodes)
            {
                translations.LoadFromXml(childNode, TranslationTypes.SKILL, skillID);
            }


            string runningCultureCountryCode = CommonFunctions.GetRunningCultureCountryCode();
            string intName;
            string runningCultureCountryCodeNotused;
            // The second out value is ignored. Example: with no translation for the current
            // country code, intName is null and INT_NAME becomes a copy of NAME.
            translations.FindTranslation(TranslationTypes.SKILL, runningCultureCountryCode, skillID, out intName, out runningCultureCountryCodeNotused);
            newRow[INT_NAME_FIELD] = intName != null ? intName : newRow[NAME_FIELD];

        }
    }
}
