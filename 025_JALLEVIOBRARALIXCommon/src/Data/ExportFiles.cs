/*
 * Holds export-file format definitions (separators, flags and optional XML tag names) in a
 * DataTable keyed by an auto-incremented FILE_ID. Each definition owns detail rows in
 * ExportFileDetails, which are matched by that ID. EncodeAsXml writes a definition and then its
 * details inside one element. LoadFromXml reads such an element into a new row, then gives each
 * child node to ExportFileDetails together with the new row's ID. Static helpers read the boolean
 * flags, and IsXMLFileFormat decides the output kind.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Xml;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class ExportFiles : DataTable {
        public const string TABLE_NAME = "EXPORT_FILES";
        public const string FILE_ID_FIELD = "FILE_ID"; // Autoincrement, PK
        public const string NAME_FIELD = "NAME"; // NotNull
        public const string DESCRIPTION_FIELD = "DESCRIPTION";
        public const string RECORD_SEPARATOR_FIELD = "RECORD_SEPARATOR";
        public const string RECORD_LINE_SEPARATOR_FIELD = "RECORD_LINE_SEPARATOR";
        public const string ADD_EMPTY_EXPORT_ID_FIELD = "ADD_EMPTY_EXPORT_ID";
        public const string ADD_COL_NAMES_FIELD = "ADD_COL_NAMES";
        public const string XML_ROOT_TAG_FIELD = "XML_ROOT_TAG";
        public const string XML_RECORDS_TAG_FIELD = "XML_RECORDS_TAG";
        public const string XML_RECORD_TAG_FIELD = "XML_RECORD_TAG";
        public const string XML_HEADER_TAG_FIELD = "XML_HEADER_TAG";
        public const string XML_DETAILS_TAG_FIELD = "XML_DETAILS_TAG";
        public const string XML_DETAIL_TAG_FIELD = "XML_DETAIL_TAG";

        public ExportFiles() {
            buildTable();
        }

        /// <summary>
        /// FILE_ID is auto-incremented from 1 and is the only key. Only NAME is required among the
        /// descriptive columns.
        /// </summary>
        private void buildTable() {
            TableName = TABLE_NAME;

            DataColumn exportFileIdColumn = Columns.Add(FILE_ID_FIELD, typeof(Int32)); // Autoincrement PK
            exportFileIdColumn.AllowDBNull = false;
            exportFileIdColumn.AutoIncrement = true;
            exportFileIdColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { exportFileIdColumn };
            DataColumn nameColumn = Columns.Add(NAME_FIELD, typeof(string)); // NotNull
            nameColumn.AllowDBNull = false;
            DataColumn descriptionColumn = Columns.Add(DESCRIPTION_FIELD, typeof(string));
            DataColumn recodSeparatorColumn = Columns.Add(RECORD_SEPARATOR_FIELD, typeof(string));
            DataColumn recordLineSeparatorColumn = Columns.Add(RECORD_LINE_SEPARATOR_FIELD, typeof(string));
            DataColumn addEmptyAccountIdRecsColumn = Columns.Add(ADD_EMPTY_EXPORT_ID_FIELD, typeof(bool));
            DataColumn addColNamesColumn = Columns.Add(ADD_COL_NAMES_FIELD, typeof(bool));
            DataColumn xmlRootTagColumn = Columns.Add(XML_ROOT_TAG_FIELD, typeof(string));
            DataColumn xmlRecordsTagColumn = Columns.Add(XML_RECORDS_TAG_FIELD, typeof(string));
            DataColumn xmlRecordTagColumn = Columns.Add(XML_RECORD_TAG_FIELD, typeof(string));
            DataColumn xmlHeaderTagColumn = Columns.Add(XML_HEADER_TAG_FIELD, typeof(string));
            DataColumn xmlDetailsTagColumn = Columns.Add(XML_DETAILS_TAG_FIELD, typeof(string));
            DataColumn xmlDetailTagColumn = Columns.Add(XML_DETAIL_TAG_FIELD, typeof(string));
        }

        // Grąžinama FILE_ID / DataRow poros, kurios aprašo naujai įterptus įrašus
        public Hashtable GetNewRowTable() {
            // Select with DataViewRowState.Added returns only rows inserted since the last
            // AcceptChanges. They are keyed by their locally assigned FILE_ID, which the primary
            // key keeps unique, so Hashtable.Add does not meet a duplicate.
            Hashtable newRowTable = new Hashtable();
            DataRow[] newExportFileRows = Select(null, null, DataViewRowState.Added);
            foreach (DataRow exportFileRow in newExportFileRows) {
                int exportFileID = (int)exportFileRow[FILE_ID_FIELD];
                newRowTable.Add(exportFileID, exportFileRow);
            }
            return newRowTable;
        } // GetNewRowTable


        public static bool ShouldAddEmptyExportAccountIDRecs(DataRow exportFileRow) {
            // An empty flag falls back to false, which is the default passed to DataHelper.ToBool.
            return DataHelper.ToBool(exportFileRow[ADD_EMPTY_EXPORT_ID_FIELD], false);
        }

        public static bool ShouldAddColumnNames(DataRow exportFileRow) {
            // Reads the column-names flag with false as the fallback.
            return DataHelper.ToBool(exportFileRow[ADD_COL_NAMES_FIELD], false);
        }

        /// <summary>
        /// FILE_ID itself is not written. It is used only to find this definition's details, which
        /// are nested inside the same element before it is closed.
        /// </summary>
        public static void EncodeAsXml(DataRow row, ExportFileDetails exportFileDetails,
            ref XmlWriter xmlWriter) {
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME)); // row

            DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, RECORD_SEPARATOR_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, RECORD_LINE_SEPARATOR_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, ADD_EMPTY_EXPORT_ID_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, ADD_COL_NAMES_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_ROOT_TAG_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_RECORDS_TAG_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_RECORD_TAG_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_HEADER_TAG_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_DETAILS_TAG_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_DETAIL_TAG_FIELD, ref xmlWriter);
            // Eksportuojame ir detales
            int exportFileID = (int)row[FILE_ID_FIELD];
            // Details are looked up in the given ExportFileDetails table by this row's FILE_ID.
            DataRow[] details = exportFileDetails.GetFileRows(exportFileID);
            foreach (DataRow detail in details) {
                ExportFileDetails.EncodeAsXml(detail, ref xmlWriter);
            }
            xmlWriter.WriteEndElement(); // row
        } // EncodeAsXml

        /// <summary>
        /// The FILE_ID is not read from XML. NewRow has already assigned the next auto-increment
        /// value, and the loaded details are linked to that fresh local ID.
        /// </summary>
        public void LoadFromXml(XmlNode node, ref ExportFileDetails exportFileDetails) {
            DataRow newRow = NewRow();
            DataHelper.ReadXmlString(node, NAME_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, RECORD_SEPARATOR_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, RECORD_LINE_SEPARATOR_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, ADD_EMPTY_EXPORT_ID_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, ADD_COL_NAMES_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_ROOT_TAG_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_RECORDS_TAG_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_RECORD_TAG_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_HEADER_TAG_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_DETAILS_TAG_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_DETAIL_TAG_FIELD, ref newRow);
            // Įkeliamos ir formato detalės
            int exportFileID = (int)newRow[FILE_ID_FIELD];
            // The row is added before its details are loaded. Rows.Add enforces the NOT NULL rule
            // on NAME, so a node that leaves NAME unset fails here and no details are loaded.
            Rows.Add(newRow);
            foreach (XmlNode childNode in node.ChildNodes) {
                exportFileDetails.LoadFromXml(childNode, exportFileID);
            }
        } // LoadFromXml

        /// <summary>
        /// Any non-DBNull root tag, even an empty string, makes the definition count as XML. Only
        /// DBNull means a separator-based file.
        /// </summary>
        public static bool IsXMLFileFormat(DataRow exportFileRow) {
            return (exportFileRow[ExportFiles.XML_ROOT_TAG_FIELD] != DBNull.Value);
        }
    }
}
