/*
 * Holds the country table, keyed by country code, with each country's currency name and a
 * RATE_TO_EUR value. On top of it the class looks up a country's currency, works out a conversion
 * factor between a country's currency and another currency, and converts rows to and from XML.
 * EncodeAsXml writes each row that is not deleted, with that country's translations nested inside.
 * LoadFromXml reads one such element back, loads its nested translations, and then fills INT_NAME
 * from the translation for the running culture.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// Table definition and handling for table COUNTRIES
    /// </summary>
    [DesignerCategory("Code")]
    public class Countries : DataTable
    {
        // table name and field names
        public const string TABLE_NAME = "COUNTRIES";
        public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
        public const string NAME_FIELD = "NAME";
        public const string INT_NAME_FIELD = "INT_NAME";
        public const string CURRENCY_NAME_FIELD = "CURRENCY_NAME";
        public const string IS_DEFAULT_FIELD = "IS_DEFAULT";
        public const string ICON_FIELD = "ICON";
        public const string RATE_TO_EUR_FIELD = "RATE_TO_EUR";

        public Countries()
            : base()
        {
            BuildTable();
        }

        // BuildTable()
        // build the COUNTRIES tables columns
        // =================================
        private void BuildTable()
        {
            // table name
            TableName = TABLE_NAME;

            // columns
            DataColumn col = this.Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL
            // Country code is the primary key, so Rows.Find can look countries up by code and
            // LoadFromXml can skip codes already present.
            this.PrimaryKey = new DataColumn[] { col };

            col = this.Columns.Add(NAME_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            // INT_NAME is never read from or written to XML; LoadFromXml derives it from
            // translations and falls back to NAME.
            this.Columns.Add(INT_NAME_FIELD, typeof(string));

            // currency name
            this.Columns.Add(CURRENCY_NAME_FIELD, typeof(string));

            this.Columns.Add(IS_DEFAULT_FIELD, typeof(bool));

            this.Columns.Add(ICON_FIELD, typeof(byte[]));

            this.Columns.Add(RATE_TO_EUR_FIELD, typeof(double));
        }

        /// <summary>
        /// Returns the CURRENCY_NAME of the row with this key, or null when no row has that country
        /// code.
        /// </summary>
        public string GetCountryCurrencyCode(string countryCode)
        {
            DataRow row = Rows.Find(countryCode);
            if (row != null)
                return DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
            else
                return null;
        }

        /// <summary>
        /// Computes the factor that turns an amount in the source country's currency into
        /// toCurrency, using the RATE_TO_EUR of both sides. It returns true only when it finds a
        /// factor. Whenever it returns false, exchangeRate is 1 and exchangeCountryCode is null,
        /// and that is also the result when both currencies are already the same.
        /// </summary>
        public bool FindExchangeRate(string countryCode, string toCurrency, out string exchangeCountryCode, out double exchangeRate)
        {
            string currency;
            double exRate;
            // FR is treated as the euro base: its currency is forced to EUR with rate 1 instead of
            // being read from the table.
            if (countryCode != "FR")
            {
                DataRow currencyRow = Rows.Find(countryCode);
                currency = DataHelper.ToString(currencyRow[CURRENCY_NAME_FIELD]);
                exRate = DataHelper.ToDouble(currencyRow[RATE_TO_EUR_FIELD], 0);
            }
            else
            {
                currency = "EUR";
                exRate = 1;
            }

            exchangeRate = 1;
            exchangeCountryCode = null;

            if (currency != toCurrency)
                if (toCurrency != "EUR")
                {
                    DataRow exCurrencyRow;
                    // The target currency must match exactly one row (see FindByCurrency), the
                    // source rate must be non-zero because it is the divisor, and the target row
                    // must carry a rate.
                    if (FindByCurrency(toCurrency, out exCurrencyRow) && exRate != 0 && exCurrencyRow[RATE_TO_EUR_FIELD] != null && exCurrencyRow[RATE_TO_EUR_FIELD] != DBNull.Value)
                    {
                        // Example: a source rate of 2 and a target rate of 10 give 10 / 2 = 5.
                        exchangeRate = (double)exCurrencyRow[RATE_TO_EUR_FIELD] / exRate;
                        exchangeCountryCode = (string)exCurrencyRow[COUNTRY_CODE_FIELD];
                        return true;
                    }
                }
                else
                {
                    if (exRate != 0)
                    {
                        // Converting to EUR needs no target row: a source rate of 4 gives 1 / 4 =
                        // 0.25, and FR is reported as the euro country.
                        exchangeRate = (double)1 / exRate;
                        exchangeCountryCode = "FR";
                        return true;
                    }
                }
            return false;
        }

        public bool FindByCurrency(string currency, out DataRow countryRow)
        {
            // Doubling single quotes keeps the value inside the quoted literal of the Select
            // expression; a null currency formats as an empty literal.
            string filterCurrency = currency != null ? currency.Replace("'", "''") : currency;
            DataRow[] rows = this.Select(string.Format("{0} = '{1}'", CURRENCY_NAME_FIELD, filterCurrency));
            // Zero matches and several countries sharing one currency both give null and false, so
            // an ambiguous currency counts as not found.
            if (rows.Length == 1)
                countryRow = rows[0];
            else
                countryRow = null;
            return (countryRow != null);
        }

        /// <summary>
        /// Encodes all Countries in XML format.
        /// </summary>
        public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter)
        {
            // Deleted rows are skipped because their current values can no longer be read.
            foreach (DataRow row  in this.Rows)
                if (row.RowState != DataRowState.Deleted)
                    EncodeAsXml(row, translations, ref xmlWriter);
        }

        public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter)
        {
            // Write start element.
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            // Country Code
            DataHelper.WriteXmlString(row, COUNTRY_CODE_FIELD, ref xmlWriter);

            // Name
            DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);

            // Currency name
            DataHelper.WriteXmlString(row, CURRENCY_NAME_FIELD, ref xmlWriter);

            // Is Default
            DataHelper.WriteXmlBool(row, IS_DEFAULT_FIELD, ref xmlWriter);

            DataHelper.WriteXmlByteArr(row, ICON_FIELD, ref xmlWriter);

            DataHelper.WriteXmlDouble(row, RATE_TO_EUR_FIELD, ref xmlWriter);
            // Translations
            string countryCode = (string)row[COUNTRY_CODE_FIELD];
            // The country's translations go in as child elements, which LoadFromXml later passes
            // back to Translations one child node at a time.
            DataRow[] typeRows = translations.GetTypeRows(TranslationTypes.COUNTRY, countryCode);
            foreach (DataRow translationRow in typeRows)
                Translations.EncodeAsXml(translationRow, ref xmlWriter);

            // Write end element.
            xmlWriter.WriteEndElement();

        }

        public void LoadFromXml(XmlNode node, ref Translations translations)
        {
            string countryCode = node.Attributes[COUNTRY_CODE_FIELD].Value;
            // When importing done by merging datasets it can lead to errors when trying to add a row from a nested hierarchy.
            if (Rows.Find(countryCode) == null)
            {
                DataRow row = NewRow();

                DataHelper.ReadXmlString(node, COUNTRY_CODE_FIELD, ref row);

                DataHelper.ReadXmlString(node, NAME_FIELD, ref row);

                DataHelper.ReadXmlString(node, CURRENCY_NAME_FIELD, ref row);

                DataHelper.ReadXmlBool(node, IS_DEFAULT_FIELD, ref row);

                DataHelper.ReadXmlByteArr(node, ICON_FIELD, ref row);

                DataHelper.ReadXmlDouble(node, RATE_TO_EUR_FIELD, ref row);

                string code = (string)row[COUNTRY_CODE_FIELD];

                // The row is added before its translations are loaded, and INT_NAME is filled in
                // afterwards on the row that is already in the table.
                Rows.Add(row);
                foreach (XmlNode childNode in node.ChildNodes)
                {
                    translations.LoadFromXml(childNode, TranslationTypes.COUNTRY, code);
                }


                string cultureCountryCode = CommonFunctions.GetRunningCultureCountryCode();
                string name;
                string reserved;
                // Looks up the COUNTRY translation of this code for the running culture's country
                // code; if that gives a null name, NAME is copied into INT_NAME instead.
                translations.FindTranslation(TranslationTypes.COUNTRY, cultureCountryCode, code, out name, out reserved);
                row[INT_NAME_FIELD] = name != null ? name : row[NAME_FIELD];
            }
        }
    }
}
