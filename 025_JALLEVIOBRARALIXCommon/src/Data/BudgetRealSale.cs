/*
 * Keeps one decimal amount per date and department, with an optional currency name, in an
 * in-memory DataTable. Rows are found by date, added, updated or deleted through AddUpdateRow,
 * which takes DBNull as "remove this date". The FindDateValue overloads all pass through
 * FindDateValueAndCurrency, which converts the stored amount into a requested currency using a
 * Countries lookup. HasCommonCurrency and FindMostCommonCurrency pick a reference currency from
 * the non-deleted rows. FillSortFieldByCommonCurrency then marks each row as matching it or not,
 * without making unchanged rows look edited.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class BudgetRealSale : DataTable {
        public const string TABLE_NAME = "BUDGET_REAL_SALE";

        #region Fields names constants
        public const string ID_FIELD = "ID"; // PK, Autoincrement
        public const string DEP_ID_FIELD = "DEP_ID"; // NotNull
        public const string DATE_FIELD = "DATE"; // NotNull
        public const string VALUE_FIELD = "VALUE"; // NotNull
        public const string CURRENCY_NAME_FIELD = "CURRENCY_NAME";
        public const string SORT_FIELD = "SORT_FIELD";
        #endregion

        // Since this property is not stored in the table it has to be implemented
        // separate from the Fields concept. This property is set from the outside.
        private int departmentID = -1;
        /// <summary>
        /// Defaults to -1 until assigned. AddNewRow and AddUpdateRow take the department ID as an
        /// argument and do not read this property.
        /// </summary>
        public int DepartmentID {
            get {
                return departmentID;
            }
            set {
                departmentID = value;
            }
        }

        public BudgetRealSale() {
            buildTable();
        }

        /// <summary>
        /// ID is an auto-incremented primary key starting at 1. DEP_ID, DATE and VALUE reject
        /// DBNull. CURRENCY_NAME and SORT_FIELD may stay empty.
        /// </summary>
        private void buildTable() {
            TableName = TABLE_NAME;

            DataColumn idColumn = Columns.Add(ID_FIELD, typeof(Int32));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };
            DataColumn depIdColumn = Columns.Add(DEP_ID_FIELD, typeof(Int32));
            depIdColumn.AllowDBNull = false;
            DataColumn dateColumn = Columns.Add(DATE_FIELD, typeof(DateTime));
            dateColumn.AllowDBNull = false;
            DataColumn valueColumn = Columns.Add(VALUE_FIELD, typeof(decimal));
            valueColumn.AllowDBNull = false;
            DataColumn currencyColumn = Columns.Add(CURRENCY_NAME_FIELD, typeof(string));
            DataColumn sortColumn = Columns.Add(SORT_FIELD, typeof(string));
        }

        public bool FindDateRow(DateTime date, out DataRow budgetRealSaleRow) {
            // The date is written into the filter as a 'yyyy-MM-dd' literal, so its time part is
            // dropped. For example, 5 March 14:30 becomes a filter for midnight of 5 March, and a
            // stored date with a nonzero time will not match. Select with only a filter returns
            // current rows, so rows already marked deleted are never found.
            DataRow[] budgetRealSaleRows = Select(string.Format("{0} = '{1}'", DATE_FIELD, date.ToString("yyyy-MM-dd")));
            
            // If several rows share the date, only the first one Select returns is used.
            // FindDateRows gives all of them.
            if (budgetRealSaleRows.Length > 0) {
                budgetRealSaleRow = budgetRealSaleRows[0];
                return true;
            }
           budgetRealSaleRow = null;
           return false;
        }

        /// <summary>
        /// Uses the same date filter as FindDateRow. When nothing matches, the out array is null
        /// rather than empty.
        /// </summary>
        public bool FindDateRows(DateTime date, out DataRow[] budgetRealSaleRows) {
            DataRow[] budgetRealSaleRows1 = Select(string.Format("{0} = '{1}'", DATE_FIELD, date.ToString("yyyy-MM-dd")));
            
            if (budgetRealSaleRows1.Length > 0) {
                budgetRealSaleRows = budgetRealSaleRows1;
                return true;
            }
            budgetRealSaleRows = null;
            return false;
        }


        public DataRow AddNewRow(int departmentID, DateTime date, decimal value, string currency) {
            DataRow newRow = NewRow();
            newRow[DEP_ID_FIELD] = departmentID; newRow[DATE_FIELD] = date; newRow[VALUE_FIELD] = value;
            // A null currency is stored as DBNull. SORT_FIELD is left empty, and ID comes from the
            // auto-increment.
            newRow[CURRENCY_NAME_FIELD] = (currency == null) ? DBNull.Value : (object)currency;
            Rows.Add(newRow);
            return newRow;
        }

        /// <summary>
        /// Returns the updated, added or deleted row. It returns null only when value is DBNull and
        /// no row exists for the date. A non-DBNull value must be a boxed decimal, because the
        /// unboxing cast for a new row throws InvalidCastException for a boxed int or double.
        /// </summary>
        public DataRow AddUpdateRow(int departmentID, DateTime date, object value, string currency) {
            DataRow row;
            if (value != DBNull.Value) {
                if (FindDateRow(date, out row)) {
                    // Rasta datos kuriai reikėjo įrašyti budget arba real value. Fiksuojamas
                    // pasikeitimas.
                    row[VALUE_FIELD] = value;
                    row[CURRENCY_NAME_FIELD] = currency;
                } else {
                    // Nerasta datos kuriai reikėjo įrašyti budget arba real value. Įdedama nauja eilutė.
                    row = AddNewRow(departmentID, date, (decimal)value, currency);
                }
            } else {
                // Calling Delete on a row still in the Added state detaches it completely, so the
                // returned row no longer belongs to the table. A row loaded earlier is only marked
                // Deleted.
                if (FindDateRow(date, out row)) {
                    // Nereikėjo įrašyti budget arba real value į datą (reikėjo ištrinti), tačiau,
                    // tai rasta lentelėje. Atlikti trinimą.
                    row.Delete();
                } // If
            } // If
            return row;
        }
        // Returns decimal value converting value amount to convertToCurrency
        public bool FindDateValue(DateTime date, string convertToCurrency, Countries countries, out decimal value) {
            // A missing row becomes 0 here, so callers must check the return value to tell "no
            // row" from a real zero amount.
            object objectValue;
            string originalCurrency;
            bool result = FindDateValueAndCurrency(date, convertToCurrency, countries, out objectValue, out originalCurrency);
            value = (objectValue != DBNull.Value) ? (decimal)objectValue : 0;
            return result;
        }

        /// <summary>
        /// Unlike the decimal overload, this one passes DBNull through when the date is not found.
        /// </summary>
        public bool FindDateValue(DateTime date, string convertToCurrency, Countries countries, out object value) {
            string originalCurrency;
            return FindDateValueAndCurrency(date, convertToCurrency, countries, out value, out originalCurrency);
        }

        // Finds value and currency and converts the value amount to convertToCurrency
        public bool FindDateValueAndCurrency(DateTime date, string convertToCurrency, Countries countries, out decimal value, out string originalCurrency) {
            // Same conversion as the object overload, but it returns 0 instead of DBNull when the
            // date is missing, and still reports the stored currency name.
            object objectValue;
            bool result = FindDateValueAndCurrency(date, convertToCurrency, countries, out objectValue, out originalCurrency);
            value = (objectValue != DBNull.Value) ? (decimal)objectValue : 0;
            return result;
        }
        
        public bool FindDateValueAndCurrency(DateTime date, string convertToCurrency, Countries countries, out object value, out string originalCurrency) {
            DataRow row;
            if (FindDateRow(date, out row)) {
                // Two steps are required here to convert the value.
                // Step:1 Finds original currency name from country code.
                // Step:2 convert money with CommonFunction.ConvertMoney()
                originalCurrency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                string originalCountryCode = CommonFunctions.GetCountryCodeFromCurrency(originalCurrency, countries);
                // The stored decimal goes through double for ConvertMoney and is cast back to
                // decimal, so the converted amount carries double precision.
                value = (decimal)CommonFunctions.ConvertMoney(originalCountryCode, (double)(decimal)row[VALUE_FIELD], convertToCurrency, countries);
                return true;
            } else {
                // When no row is found, value is set to DBNull and originalCurrency to null, which
                // is what the wrapper overloads test for.
                value = DBNull.Value;
                originalCurrency = null;
                return false;
            }
        }

        // Ar visose lentelės eilutėse yra vienodos valiutos? Taip, jei true, tada valiuta grąžinama
        // išvedimo parametre.
        public bool HasCommonCurrency(out string commonCurrency) {
            // Skips deleted rows and rows whose currency reads back as null. Example: EUR, empty,
            // EUR gives true with EUR. On a mismatch such as EUR then USD, it returns false but
            // commonCurrency still holds the first currency seen (EUR). An empty table gives false
            // with null.
            commonCurrency = null;
            foreach (DataRow row in Rows) {
                if (row.RowState != DataRowState.Deleted) {
                    string newCurrency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    if (newCurrency != null) {
                        if (commonCurrency == null) {
                            commonCurrency = newCurrency;
                        }
                        else if (commonCurrency != newCurrency) {
                            return false;
                        }
                    }
                }
            } // foreach
            return (commonCurrency != null);
        } // HasCommonCurrency

        // Randama valiuta, kuri fiksuojama daugiausiai eilučių.
        public string FindMostCommonCurrency() {
            // Counts each non-null currency over the non-deleted rows. Because the comparison is
            // strictly greater, a tie keeps whichever key the dictionary enumerates first, and the
            // dictionary does not promise an order. Returns null when no row has a currency.
            IDictionary<string, int> currs = new Dictionary<string, int>();
            foreach (DataRow row in Rows) {
                if (row.RowState != DataRowState.Deleted) {
                    string curr = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    if (curr != null) {
                        if (currs.ContainsKey(curr)) {
                            currs[curr] += 1;
                        }
                        else {
                            currs.Add(curr, 1);
                        }
                    }
                }
            }
            int maxCurrAppearances = 0;
            string mostCommonCurrency = null;
            foreach (KeyValuePair<string, int> pair in currs) {
                if (pair.Value > maxCurrAppearances) {
                    maxCurrAppearances = pair.Value;
                    mostCommonCurrency = pair.Key;
                }
            }
            return mostCommonCurrency;
        } // FindMostCommonCurrency

        // Užpildomas SORT_FIELD. 
        public void FillSortFieldByCommonCurrency(string commonCurrency) {
            // A null currency leaves every row untouched, including any SORT_FIELD values already
            // set.
            if (commonCurrency != null) {
                foreach (DataRow row in Rows) {
                    if (row.RowState == DataRowState.Deleted) {
                        continue;
                    }
                    string curr = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    // The state must be read before SORT_FIELD is written, because that write
                    // turns an Unchanged row into Modified. Added and Modified rows keep their
                    // state.
                    DataRowState rowState = row.RowState;
                    // Rows with no currency also get "2". As strings, "1" sorts ahead of "2", so
                    // rows in the common currency come first.
                    row[SORT_FIELD] = commonCurrency.Equals(curr) ? "1" : "2";
                    // Nepakeistos eilutės lieka nepakeistos: rikiavimo lauko užpildymas
                    // nelaikomas duomenų pakeitimu.
                    if (rowState == DataRowState.Unchanged) {
                        row.AcceptChanges();
                    }
                } // foreach
            } // if
        } // FillSortFieldByCommonCurrency
    }
}
