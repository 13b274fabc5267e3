/*
 * Defines the typed table of export-file layout entries. Each row is one output field of an export
 * file, either a constant or a named data field, grouped by FILE_ID, split into header and body
 * rows and ordered by ORDER_INDEX. Instance methods add, delete, copy and select the rows of one
 * file, and new rows take the next order index from the current row count. Static helpers read a
 * row's settings with defaults. FormatValue turns a value into fixed-width text from a row's
 * length, format, fill, alignment and plus sign, and it first accepts and rewrites the format
 * through ValidateDateFormat or ValidateNumberFormat. EncodeAsXml and LoadFromXml carry rows
 * through XML without their IDs.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// Table of layout rows keyed by an auto-increment ID; the DesignerCategory attribute makes
    /// Visual Studio open the class as code rather than in the component designer.
    /// </summary>
    [DesignerCategory("Code")]
    public class ExportFileDetails: DataTable
    {
        #region Constants

        public const string TABLE_NAME = "EXPORT_FILE_DETAILS";

        public const string ID_FIELD = "ID";
        public const string FILE_ID_FIELD = "FILE_ID";
        public const string ORDER_INDEX_FIELD = "ORDER_INDEX";
        public const string IS_HEADER_FIELD = "IS_HEADER";
        public const string NOTE_FIELD = "NOTE";
        public const string DATA_TYPE_FIELD = "DATA_TYPE";
        public const string FIELD_NAME_FIELD = "FIELD_NAME";
        public const string PARAMETER_FIELD = "PARAMETER";
        public const string LENGTH_FIELD = "LENGTH";
        public const string ALIGNMENT_FIELD = "ALIGNMENT";
        public const string FORMAT_FIELD = "FORMAT";
        public const string FILL_WITH_CHAR_FIELD = "FILL_WITH_CHAR";
        public const string PLUS_SIGN_CHAR_FIELD = "PLUS_SIGN_CHAR";
        public const string XML_TAG_FIELD = "XML_TAG";

        #endregion

        public ExportFileDetails()
        {
            this.buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            // ID starts at 1 and is assigned by the table, so the methods that add rows (AddNew*,
            // CopyFile, LoadFromXml) never set it.
            DataColumn column = this.Columns.Add(ID_FIELD, typeof(Int32));
            column.AllowDBNull = false;
            column.AutoIncrement = true;
            column.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[] { column };

            // FILE_ID, ORDER_INDEX and DATA_TYPE reject null, so Rows.Add throws if any of them is
            // left unset; the other columns may stay null and get their defaults from the static
            // getters.
            column = this.Columns.Add(FILE_ID_FIELD, typeof(Int32));
            column.AllowDBNull = false;
            column = this.Columns.Add(ORDER_INDEX_FIELD, typeof(Int32));
            column.AllowDBNull = false;
            this.Columns.Add(IS_HEADER_FIELD, typeof(Boolean));
            this.Columns.Add(NOTE_FIELD, typeof(String));
            column = this.Columns.Add(DATA_TYPE_FIELD, typeof(String));
            column.AllowDBNull = false;
            this.Columns.Add(FIELD_NAME_FIELD, typeof(String));
            this.Columns.Add(PARAMETER_FIELD, typeof(String));
            this.Columns.Add(LENGTH_FIELD, typeof(Int32));
            this.Columns.Add(ALIGNMENT_FIELD, typeof(String));
            this.Columns.Add(FORMAT_FIELD, typeof(String));
            this.Columns.Add(FILL_WITH_CHAR_FIELD, typeof(String));
            this.Columns.Add(PLUS_SIGN_CHAR_FIELD, typeof(String));
            this.Columns.Add(XML_TAG_FIELD, typeof(String));
        }

        /// <summary>
        /// Hands the table, the given Hashtable and the FILE_ID column name to
        /// DataHelper.ReplaceIDs, which does all the work.
        /// </summary>
        public void UpdateExportFileIDs(Hashtable newExportFiles)
        {
            DataHelper.ReplaceIDs(this, newExportFiles, FILE_ID_FIELD);
        }

        /// <summary>
        /// DataRow.Delete drops rows that were only added and marks the others Deleted until
        /// AcceptChanges, so the deletions stay visible to a data adapter; later Select calls no
        /// longer return them.
        /// </summary>
        public void DeleteFile(int fileID)
        {
            DataRow[] rows = this.Select(String.Format("{0} = {1}", FILE_ID_FIELD, fileID));
            foreach (DataRow row in rows)
            {
                row.Delete();
            }
        }

        /// <summary>
        /// Parses DATA_TYPE into the enum and falls back to Unknown when DataHelper.ToEnum cannot
        /// convert it; the three getters below follow the same pattern with their own defaults
        /// (Unknown field, Right alignment, not a header).
        /// </summary>
        public static ExportFileDetailTypes GetDetailType(DataRow detailRow)
        {
            return (ExportFileDetailTypes)DataHelper.ToEnum(detailRow[DATA_TYPE_FIELD], typeof(ExportFileDetailTypes), ExportFileDetailTypes.Unknown);
        }

        public static ExportFileDetailFields GetDetailField(DataRow detailRow)
        {
            return (ExportFileDetailFields)DataHelper.ToEnum(detailRow[FIELD_NAME_FIELD], typeof(ExportFileDetailFields), ExportFileDetailFields.Unknown);
        }

        public static ExportFileDetailAlignment GetDetailAlignment(DataRow detailRow)
        {
            return (ExportFileDetailAlignment)DataHelper.ToEnum(detailRow[ALIGNMENT_FIELD], typeof(ExportFileDetailAlignment), ExportFileDetailAlignment.Right);
        }

        public static Boolean IsHeaderRow(DataRow detailRow)
        {
            return DataHelper.ToBool(detailRow[IS_HEADER_FIELD], false);
        }

        /// <summary>
        /// Builds display text. A CONST row with a parameter shows the translated type followed by
        /// the value in quotes, e.g. ('ABC'). A CONST row without a parameter shows only the
        /// translated type. Any other type shows the translated FIELD_NAME.
        /// </summary>
        public static String GetDetailTypeText(DataRow detailRow)
        {
            ExportFileDetailTypes detailType = ExportFileDetails.GetDetailType(detailRow);

            if (detailType == ExportFileDetailTypes.CONST)
            {
                String constValue = DataHelper.ToString(detailRow[PARAMETER_FIELD]);

                if (constValue != null)
                {
                    return String.Format("{0} ('{1}')", CommonFunctions.Translate(detailType), constValue);
                }
                else
                {
                    return CommonFunctions.Translate(detailType);
                }
            }
            else
            {
                return CommonFunctions.Translate(detailRow[FIELD_NAME_FIELD]);
            }
        }

        /// <summary>
        /// Filters on the file id and sorts header rows (IS_HEADER true) before body rows, then by
        /// ORDER_INDEX ascending. The body branch also takes rows whose IS_HEADER is null, matching
        /// IsHeaderRow's false default.
        /// </summary>
        public DataRow[] GetFileRows(int fileID, Boolean header)
        {
            if (header)
            {
                return this.Select(String.Format("{0} = {1} AND {2} = 'True'", FILE_ID_FIELD, fileID, IS_HEADER_FIELD), String.Format("{0} DESC, {1} ASC", IS_HEADER_FIELD, ORDER_INDEX_FIELD));
            }
            else
            {
                return this.Select(String.Format("{0} = {1} AND ({2} Is Null OR {2} = 'False')", FILE_ID_FIELD, fileID, IS_HEADER_FIELD), String.Format("{0} DESC, {1} ASC", IS_HEADER_FIELD, ORDER_INDEX_FIELD));
            }
        }

        /// <summary>
        /// Returns header and body rows of the file together, in the same header-first, then
        /// order-index sequence.
        /// </summary>
        public DataRow[] GetFileRows(int fileID)
        {
            return this.Select(String.Format("{0} = {1}", FILE_ID_FIELD, fileID), String.Format("{0} DESC, {1} ASC", IS_HEADER_FIELD, ORDER_INDEX_FIELD));
        }

        /// <summary>
        /// Builds a text key in the same order as GetFileRows: header rows start with 0 and body
        /// rows with 1, followed by the order index padded to three digits. A body row with index 7
        /// gives "1007", and a header row with index 12 gives "0012". The key only sorts correctly
        /// for indexes 0 to 999, and ORDER_INDEX must hold an Int32.
        /// </summary>
        public static String GetSortedKey(DataRow detailRow)
        {
            Int32 orderIndex = (Int32)detailRow[ORDER_INDEX_FIELD];
            Boolean header = IsHeaderRow(detailRow);
            return (header ? "0" : "1") + orderIndex.ToString("000");
        }

        /// <summary>
        /// Returns the effective length in brackets, e.g. "[10]", or null when it is zero or less,
        /// so callers can show nothing.
        /// </summary>
        public static String GetDetailLengthText(DataRow detailRow)
        {
            Int32 length = GetDetailLength(detailRow);
            if (length > 0)
            {
                return String.Format("[{0}]", GetDetailLength(detailRow));
            }
            return null;
        }

        /// <summary>
        /// An explicit LENGTH other than zero is returned as it is. A null or zero LENGTH on a
        /// CONST row falls back to the length of its PARAMETER text, so constant "ABC" gives 3. On
        /// other types it stays 0, which FormatValue treats as no fixed width.
        /// </summary>
        public static Int32 GetDetailLength(DataRow detailRow)
        {
            Int32 length = DataHelper.ToInt(detailRow[LENGTH_FIELD], 0);

            if (length == 0)
            {
                ExportFileDetailTypes detailType = GetDetailType(detailRow);

                if (detailType == ExportFileDetailTypes.CONST)
                {
                    String constValue = DataHelper.ToString(detailRow[PARAMETER_FIELD], String.Empty);

                    length = constValue.Length;
                }
            }
            return length;
        }

        /// <summary>
        /// Replaces the rows of file fileID with copies of the rows of file copyFileID. The target
        /// rows are deleted first so the new copies are not caught by that delete. Each source
        /// field except ID and FILE_ID is then copied into a new row that carries the target id and
        /// a fresh auto-increment ID.
        /// </summary>
        public void CopyFile(int copyFileID, int fileID)
        {
            DataRow[] rows = this.Select(String.Format("{0} = {1}", FILE_ID_FIELD, fileID));
            foreach (DataRow row in rows)
            {
                row.Delete();
            }

            rows = this.Select(String.Format("{0} = {1}", FILE_ID_FIELD, copyFileID));
            foreach (DataRow row in rows)
            {
                DataRow newRow = this.NewRow();
                newRow[FILE_ID_FIELD] = fileID;
                newRow[ORDER_INDEX_FIELD] = row[ORDER_INDEX_FIELD];
                newRow[IS_HEADER_FIELD] = row[IS_HEADER_FIELD];
                newRow[NOTE_FIELD] = row[NOTE_FIELD];
                newRow[DATA_TYPE_FIELD] = row[DATA_TYPE_FIELD];
                newRow[FIELD_NAME_FIELD] = row[FIELD_NAME_FIELD];
                newRow[PARAMETER_FIELD] = row[PARAMETER_FIELD];
                newRow[LENGTH_FIELD] = row[LENGTH_FIELD];
                newRow[ALIGNMENT_FIELD] = row[ALIGNMENT_FIELD];
                newRow[FORMAT_FIELD] = row[FORMAT_FIELD];
                newRow[FILL_WITH_CHAR_FIELD] = row[FILL_WITH_CHAR_FIELD];
                newRow[PLUS_SIGN_CHAR_FIELD] = row[PLUS_SIGN_CHAR_FIELD];
                newRow[XML_TAG_FIELD] = row[XML_TAG_FIELD];

                this.Rows.Add(newRow);
            }
        }

        /// <summary>
        /// Reads the layout settings from the row, with the length fallback of GetDetailLength and
        /// Right as default alignment, and discards the stringCut and invalidFormat flags.
        /// </summary>
        public static String FormatValue(Object value, DataRow fileDetailRow)
        {
            Boolean stringCut, invalidFormat;

            Int32 length = GetDetailLength(fileDetailRow);
            String format = DataHelper.ToString(fileDetailRow[FORMAT_FIELD]);
            String fillWith = DataHelper.ToString(fileDetailRow[FILL_WITH_CHAR_FIELD]);
            ExportFileDetailAlignment alignment = GetDetailAlignment(fileDetailRow);
            String plusSymbol = DataHelper.ToString(fileDetailRow[PLUS_SIGN_CHAR_FIELD]);

            return FormatValue(value, length, format, fillWith, alignment, plusSymbol, out stringCut, out invalidFormat);
        }

        /// <summary>
        /// Works in three steps: render the value by type, move a number's sign into a prefix, then
        /// pad or cut to length. Null and DBNull become the empty string. invalidFormat reports
        /// that the format was rejected and a default rendering was used; stringCut reports that
        /// the text was shortened.
        /// </summary>
        public static String FormatValue(Object value, Int32 length, String format, String fillWith, ExportFileDetailAlignment alignment, String plusSymbol, out Boolean stringCut, out Boolean invalidFormat)
        {
            #region General checks

            invalidFormat = false;

            String dataStr;
            String prefix = String.Empty;

            if (value == null || value == DBNull.Value)
            {
                value = String.Empty;
            }

            if (value is DateTime)
            {
                // A valid date format is applied with invariant culture, and a rejected one falls
                // back to yyyy-MM-dd with invariant culture. With no format, the same yyyy-MM-dd
                // pattern is applied through the current culture.
                if (format != null && format.Length > 0)
                {
                    invalidFormat = !ValidateDateFormat(ref format);
                    if (!invalidFormat)
                    {
                        dataStr = ((DateTime)value).ToString(format, System.Globalization.DateTimeFormatInfo.InvariantInfo);
                    }
                    else
                    {
                        dataStr = ((DateTime)value).ToString("yyyy-MM-dd", System.Globalization.DateTimeFormatInfo.InvariantInfo);
                    }
                }
                else
                {
                    dataStr = ((DateTime)value).ToString("yyyy-MM-dd");
                }
            }
            else if (value is Int32 || value is Double)
            {
                // Only Int32 and Double take this path; other numeric types such as Decimal or
                // Int64 go to ToString below. The sign goes into prefix and the number is made
                // positive, so zero padding can sit between sign and digits. Zero and positive
                // values get plusSymbol when one is set.
                Boolean decimalSepComma;
                Boolean removeDecimalPoint;

                Double dataDouble = Convert.ToDouble(value);
                if (dataDouble < 0)
                {
                    prefix = "-";
                }
                else
                {
                    if (plusSymbol != null && plusSymbol.Length > 0)
                    {
                        prefix = plusSymbol;
                    }
                }
                dataDouble = Math.Abs(dataDouble);

                // Example: -12.5 with format "0,00" gives prefix "-". ValidateNumberFormat turns
                // the format into "0.00", so the text is "12.50" and then "12,50". With "0{.}00"
                // the text is "1250". A rejected format writes the plain invariant number, "12.5".
                if (format != null && format.Length > 0)
                {
                    invalidFormat = !ValidateNumberFormat(ref format, out decimalSepComma, out removeDecimalPoint);
                    if (!invalidFormat)
                    {
                        dataStr = dataDouble.ToString(format, System.Globalization.NumberFormatInfo.InvariantInfo);
                        if (removeDecimalPoint)
                        {
                            dataStr = dataStr.Replace(".", String.Empty);
                        }
                        else if (decimalSepComma)
                        {
                            dataStr = dataStr.Replace('.', ',');
                        }
                    }
                    else
                    {
                        dataStr = dataDouble.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                    }
                }
                else
                {
                    dataStr = dataDouble.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                }
            }
            else
            {
                dataStr = value.ToString();
            }
            #endregion

            // Only the first character of FILL_WITH_CHAR is used; a null or empty value means
            // spaces.
            if (fillWith == null || fillWith.Length == 0)
            {
                fillWith = " ";
            }

            stringCut = false;

            // The prefix counts toward the width. A length of zero or less is replaced by the
            // actual length, so the text is neither padded nor cut.
            Int32 actualLength = dataStr.Length + prefix.Length;
            if (length <= 0)
            {
                length = actualLength;
            }

            if (actualLength < length)
            {
                Int32 filler = length - actualLength;
                String fillerStr = new String(fillWith[0], filler);

                // With length 8 and text "12.50" plus prefix "-", there are 6 characters and 2 to
                // fill. Right with fill "0" gives "-0012.50", keeping the sign in front of the
                // zeros. Right with a space gives "  -12.50". Any other alignment pads on the
                // right to give "-12.50  ".
                if (alignment == ExportFileDetailAlignment.Right)
                {
                    if (fillWith == "0")
                    {
                        dataStr = prefix + fillerStr + dataStr;
                    }
                    else
                    {
                        dataStr = fillerStr + prefix + dataStr;
                    }
                }
                else
                {
                    dataStr = prefix + dataStr + fillerStr;
                }
            }
            else
            {
                dataStr = prefix + dataStr;
                // Text that is too long keeps its leftmost characters, prefix included: "ABCDEFGH"
                // with length 5 becomes "ABCDE" and stringCut is set.
                if (actualLength > length)
                {
                    dataStr = dataStr.Substring(0, length);
                    stringCut = true;
                }
            }
            return dataStr;
        }

        /// <summary>
        /// Accepts a date format made only of d, m and y in any case, plus the separators '.',
        /// '\\', '-' and '/', and needs at least one letter. Anything else, such as 'h' or an inner
        /// space, returns false, but the lower-cased, trimmed text is still written back. On
        /// success every m becomes M, meaning month rather than minute, and each backslash is
        /// doubled so it prints literally. "DD.MM.YYYY" becomes "dd.MM.yyyy". A null or empty
        /// format returns true.
        /// </summary>
        public static Boolean ValidateDateFormat(ref String format)
        {
            if (format != null && format.Length > 0)
            {
                format = format.ToLower().Trim();

                Boolean dateTimeSpec = false;
                Boolean someOtherSpec = false;

                foreach (Char ch in format)
                {
                    switch (ch)
                    {
                        case 'd':
                        case 'm':
                        case 'y':
                            dateTimeSpec = true;
                            continue;
                        case '.':
                        case '\\':
                        case '-':
                        case '/':
                            continue;
                        default:
                            someOtherSpec = true;
                            break;
                    }
                }

                if (!dateTimeSpec || someOtherSpec) return false;

                format = format.Replace('m', 'M');
                format = format.Replace("\\", "\\\\");
            }
            return true;
        }

        /// <summary>
        /// Accepts a format made only of '0' digits and at most one decimal point, e.g. "0.00" or
        /// "000". A comma is first turned into a point and sets decimalSepComma. "{.}" is turned
        /// into a point and sets removeDecimalPoint. So "0,00" and "0{.}00" both end as "0.00". Any
        /// other character, such as '#', or a second point returns false. An empty format returns
        /// true; format must not be null, which FormatValue ensures.
        /// </summary>
        public static Boolean ValidateNumberFormat(ref String format, out Boolean decimalSepComma, out Boolean removeDecimalPoint)
        {
            decimalSepComma = false;
            removeDecimalPoint = false;

            if (format.Length > 0)
            {
                format = format.ToLower().Trim();

                if (format.Contains(","))
                {
                    format = format.Replace(',', '.');
                    decimalSepComma = true;
                }

                if (format.Contains("{.}"))
                {
                    format = format.Replace("{.}", ".");
                    removeDecimalPoint = true;
                }

                Boolean decimalPointFound = false;
                foreach (Char ch in format)
                {
                    if ((ch != '0' && ch != '.'))
                    {
                        return false;
                    }
                    if (ch == '.')
                    {
                        if (decimalPointFound)
                        {
                            return false;
                        }
                        else
                        {
                            decimalPointFound = true;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Scans the header or body rows of one file for a HOURS_TOTAL or SUM_TOTAL field; an
        /// unparsable FIELD_NAME reads as Unknown and does not match.
        /// </summary>
        public Boolean ContainsTotalFields(int fileID, Boolean header)
        {
            DataRow[] rows = GetFileRows(fileID, header);
            foreach (DataRow row in rows)
            {
                if (IsTotalFieldRow(row))
                {
                    return true;
                }
            }
            return false;
        }
        private Boolean IsTotalFieldRow(DataRow detailRow)
        {
            ExportFileDetailFields detailField = GetDetailField(detailRow);
            return detailField == ExportFileDetailFields.HOURS_TOTAL
                || detailField == ExportFileDetailFields.SUM_TOTAL;
        }

        /// <summary>
        /// Same scan as ContainsTotalFields, looking for a DATE field instead.
        /// </summary>
        public Boolean ContainsDateFields(int fileID, Boolean header)
        {
            DataRow[] rows = GetFileRows(fileID, header);
            foreach (DataRow row in rows)
            {
                if (IsDateFieldRow(row))
                {
                    return true;
                }
            }
            return false;
        }
        private Boolean IsDateFieldRow(DataRow detailRow)
        {
            ExportFileDetailFields detailField = GetDetailField(detailRow);
            return detailField == ExportFileDetailFields.DATE;
        }

        /// <summary>
        /// Counts the current header or body rows of a file, numbering the two parts separately.
        /// The AddNew* methods use the count plus one as the next ORDER_INDEX, so with three body
        /// rows the next body row gets 4.
        /// </summary>
        private Int32 countRows(int fileID, Boolean header)
        {
            DataRow[] rows = GetFileRows(fileID, header);
            if (rows != null)
            {
                return rows.Length;
            }
            else
            {
                return 0;
            }
        }

        public void AddNewFieldRow(Boolean header, int fileID, ExportFileDetailFields field)
        {
            this.AddNewFieldRow(header, fileID, field, null);
        }

        /// <summary>
        /// Appends a FIELD row at the end of the header or body part of the file. FORMAT is set
        /// only when given, and LENGTH, alignment and fill stay null for the getters' defaults.
        /// </summary>
        public void AddNewFieldRow(Boolean header, int fileID, ExportFileDetailFields field, String format)
        {
            DataRow newRow = this.NewRow();
            newRow[FILE_ID_FIELD] = fileID;
            newRow[ORDER_INDEX_FIELD] = countRows(fileID, header) + 1;
            newRow[IS_HEADER_FIELD] = header;
            newRow[DATA_TYPE_FIELD] = ExportFileDetailTypes.FIELD.ToString();
            newRow[FIELD_NAME_FIELD] = field.ToString();
            if (format != null)
            {
                newRow[FORMAT_FIELD] = format;
            }

            this.Rows.Add(newRow);
        }

        public void AddNewConstantRow(Boolean header, int fileID, String value)
        {
            this.AddNewConstantRow(header, fileID, value, -1);
        }

        /// <summary>
        /// Appends a CONST row holding value in PARAMETER. The -1 passed by the shorter overload
        /// leaves LENGTH null, so GetDetailLength then uses the value's own length.
        /// </summary>
        public void AddNewConstantRow(Boolean header, int fileID, String value, int length)
        {
            DataRow newRow = this.NewRow();
            newRow[FILE_ID_FIELD] = fileID;
            newRow[ORDER_INDEX_FIELD] = countRows(fileID, header) + 1;
            newRow[IS_HEADER_FIELD] = header;
            newRow[DATA_TYPE_FIELD] = ExportFileDetailTypes.CONST.ToString();
            newRow[PARAMETER_FIELD] = value;
            if (length != -1)
            {
                newRow[LENGTH_FIELD] = length;
            }
            this.Rows.Add(newRow);
        }

        /// <summary>
        /// Writes the row as one element named by DataHelper.GetItemName, with the same twelve
        /// fields that LoadFromXml reads back. ID and FILE_ID are not written: LoadFromXml takes
        /// the file id from its caller, and the table assigns a new ID.
        /// </summary>
        public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
        {
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            DataHelper.WriteXmlInt(row, ORDER_INDEX_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, IS_HEADER_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, NOTE_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, DATA_TYPE_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, FIELD_NAME_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, PARAMETER_FIELD, ref xmlWriter);
            DataHelper.WriteXmlInt(row, LENGTH_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, ALIGNMENT_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, FORMAT_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, FILL_WITH_CHAR_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, PLUS_SIGN_CHAR_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, XML_TAG_FIELD, ref xmlWriter);

            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Adds one row from an element written by EncodeAsXml and attaches it to fileID, with ID
        /// from auto-increment. Rows.Add throws if ORDER_INDEX or DATA_TYPE is left null after
        /// reading.
        /// </summary>
        public void LoadFromXml(XmlNode node, int fileID)
        {
            DataRow newRow = this.NewRow();

            newRow[FILE_ID_FIELD] = fileID;
            DataHelper.ReadXmlInt(node, ORDER_INDEX_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, IS_HEADER_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, NOTE_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, DATA_TYPE_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, FIELD_NAME_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, PARAMETER_FIELD, ref newRow);
            DataHelper.ReadXmlInt(node, LENGTH_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, ALIGNMENT_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, FORMAT_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, FILL_WITH_CHAR_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, PLUS_SIGN_CHAR_FIELD, ref newRow);
            DataHelper.ReadXmlString(node, XML_TAG_FIELD, ref newRow);

            this.Rows.Add(newRow);
        }
    }
}
