/*
 * Holds payment rules as an in-memory table and moves its rows to and from XML. The constructor
 * builds the schema. The instance writer walks the live rows and passes each one to the static
 * per-row writer, and LoadFromXml turns one item node back into a new row. The row writer emits
 * the name, five decimal fields and four flags, but not the ID, so a loaded row takes a fresh ID
 * from the auto-increment counter.
 */
using System;
using System.Xml;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// The attribute makes the Visual Studio designer open this DataTable subclass as code rather
    /// than as a design surface.
    /// </summary>
    [System.ComponentModel.DesignerCategory("Code")]
    public class PaymentRules : DataTable
    {
        /// <summary>
        /// TABLE_NAME also supplies the XML item element name through DataHelper.GetItemName.
        /// </summary>
        public const string TABLE_NAME = "PAYMENT_RULES";
        public const string ID_FIELD = "ID";
        public const string NAME_FIELD = "NAME";
        public const string HOURLY_PAY_FIELD = "HOURLY_PAY";
        public const string MONTHLY_PAY_FIELD = "MONTHLY_PAY";
        public const string HOURS_PER_MONTH_FIELD = "HOURS_PER_MONTH";
        public const string VACATION_PAY_FIELD = "VACATION_PAY";
        public const string HOURLY_SERVICE_INCREMENT_FIELD = "HOURLY_SERVICE_INCREMENT";
        public const string IS_HOURLY_PAY_FIELD = "IS_HOURLY_PAY";
        public const string IS_FIXED_PAY_FIELD = "IS_FIXED_PAY";
        public const string PAY_DIFF_TIMEBANK_FIELD = "PAY_DIFF_TIMEBANK";
        public const string PAY_BONUS_FIELD = "PAY_BONUS";
       
        public PaymentRules()
        {
            buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;
            
            // ID is a non-null auto-increment primary key seeded at 1, so rows made with NewRow
            // get 1, 2, 3 in turn, and adding a row with a duplicate ID throws.
            DataColumn columnID = this.Columns.Add(ID_FIELD, typeof (Int32));
            columnID.AllowDBNull = false;
            columnID.AutoIncrement = true;
            columnID.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[] { columnID };

            // Only NAME is required besides ID; the pay columns and the flags accept DBNull.
            this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
            
            this.Columns.Add(HOURLY_PAY_FIELD, typeof(decimal));
            this.Columns.Add(MONTHLY_PAY_FIELD, typeof(decimal));
            this.Columns.Add(HOURS_PER_MONTH_FIELD, typeof(decimal));
            this.Columns.Add(VACATION_PAY_FIELD, typeof(decimal));
            this.Columns.Add(HOURLY_SERVICE_INCREMENT_FIELD, typeof(decimal));  
            this.Columns.Add(IS_HOURLY_PAY_FIELD, typeof(bool));
            this.Columns.Add(IS_FIXED_PAY_FIELD, typeof(bool));
            this.Columns.Add(PAY_DIFF_TIMEBANK_FIELD, typeof(bool));
            this.Columns.Add(PAY_BONUS_FIELD, typeof(bool));
             
        }


        public void EncodeAsXml(ref XmlWriter xmlWriter)
        {
            foreach(DataRow row in this.Rows)
            {
                // Deleted rows are skipped because reading a deleted row's values throws; they
                // stay in Rows until changes are accepted.
                if( row.RowState != DataRowState.Deleted)
                {
                    EncodeAsXml(row, ref xmlWriter);
                }
            }
        }
        
        public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
        {
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
            DataHelper.WriteXmlDecimal(row, HOURLY_PAY_FIELD, ref xmlWriter);
            DataHelper.WriteXmlDecimal(row, MONTHLY_PAY_FIELD, ref xmlWriter);
            DataHelper.WriteXmlDecimal(row, HOURS_PER_MONTH_FIELD, ref xmlWriter);
            DataHelper.WriteXmlDecimal(row, VACATION_PAY_FIELD, ref xmlWriter);
            DataHelper.WriteXmlDecimal(row, HOURLY_SERVICE_INCREMENT_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, IS_HOURLY_PAY_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, IS_FIXED_PAY_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, PAY_DIFF_TIMEBANK_FIELD, ref xmlWriter);
            DataHelper.WriteXmlBool(row, PAY_BONUS_FIELD, ref xmlWriter);

            xmlWriter.WriteEndElement();
        }

        public void LoadFromXml(XmlNode node)
        {
            // NewRow draws the next ID, but the row joins the table only at the end. If NAME is
            // still null by then, Rows.Add throws because that column disallows DBNull.
            DataRow newRow = this.NewRow();

            DataHelper.ReadXmlString(node, NAME_FIELD, ref newRow);
            DataHelper.ReadXmlDecimal(node, HOURLY_PAY_FIELD, ref newRow);
            DataHelper.ReadXmlDecimal(node, MONTHLY_PAY_FIELD, ref newRow);
            DataHelper.ReadXmlDecimal(node, HOURS_PER_MONTH_FIELD, ref newRow);
            DataHelper.ReadXmlDecimal(node, VACATION_PAY_FIELD, ref newRow);
            DataHelper.ReadXmlDecimal(node, HOURLY_SERVICE_INCREMENT_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, IS_HOURLY_PAY_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, IS_FIXED_PAY_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, PAY_DIFF_TIMEBANK_FIELD, ref newRow);
            DataHelper.ReadXmlBool(node, PAY_BONUS_FIELD, ref newRow);

            this.Rows.Add(newRow);
        }

        
    }
}
