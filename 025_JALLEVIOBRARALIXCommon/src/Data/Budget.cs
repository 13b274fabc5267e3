/*
 * Holds one budget value per date and budget type in a DataTable, with lookups keyed by day and
 * type. Rows are found with DataTable.Select filters that compare DATE with a "yyyy-MM-dd"
 * literal, so a stored date with a time of day other than midnight will not match. AddUpdateRow
 * uses FindDateRow to decide between overwriting, inserting and deleting. All FindDateValue and
 * FindDateValueAndCurrency overloads end in FindDateRow; their decimal variants turn a missing row
 * into 0. The currency helpers scan the non-deleted rows for a shared or most frequent currency,
 * which FillSortFieldByCommonCurrency then uses to mark rows for sorting.
 */
using System;
using System.Data;
using System.Collections.Generic;

using JALLEVIO.BRARALIX.Common.Data;


namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
    public class Budget : DataTable
    {
	    public const string TABLE_NAME = "BUDGET";
        public const string BUDGET_ID_FIELD = "BUDGET_ID";
        public const string DEP_ID_FIELD = "DEP_ID";
        public const string DATE_FIELD = "DATE";
        public const string TYPE_ID_FIELD = "TYPE_ID";
        public const string VALUE_FIELD = "VALUE";
        public const string CURRENCY_NAME_FIELD = "CURRENCY_NAME";
        public const string SORT_FIELD = "SORT_FIELD";

        /// <summary>
        /// Holds -1 until a caller sets it. AddNewRow and AddUpdateRow take the department as a
        /// parameter instead.
        /// </summary>
        int departmentID = -1;
        public int DepartmentID
        {
            get { return departmentID; }
            set { departmentID = value; }
        }

        public Budget()
        {
            buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            // Create datetime column and primary key
            DataColumn budgetIDColumn = this.Columns.Add(BUDGET_ID_FIELD, typeof(Int32));
            budgetIDColumn.AllowDBNull = false;
            // New rows get BUDGET_ID values 1, 2, 3 and so on. Because this column is the primary
            // key, Rows.Find works by budget id.
            budgetIDColumn.AutoIncrement = true;
            budgetIDColumn.AutoIncrementSeed = 1;

            this.PrimaryKey = new DataColumn[] {budgetIDColumn};

            // Department, date, type and value are required, so Rows.Add throws if any of them is
            // left DBNull. The currency and sort columns may stay empty.
            Columns.Add(Budget.DEP_ID_FIELD, typeof(Int32)).AllowDBNull = false;
            Columns.Add(Budget.DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
            Columns.Add(Budget.TYPE_ID_FIELD, typeof(Int32)).AllowDBNull = false;
            Columns.Add(Budget.VALUE_FIELD, typeof(Decimal)).AllowDBNull = false;
            Columns.Add(Budget.CURRENCY_NAME_FIELD, typeof(string));
            Columns.Add(Budget.SORT_FIELD, typeof(string));
        }

        /// <summary>
        /// navrati row z tabulky
        /// </summary>
        /// <param name="date">datum</param>
        /// <param name="budgetTypeID">typ</param>
        /// <param name="budgetRow"></param>
        /// <returns>true ak row existuje</returns>
        public bool FindDateRow(DateTime date, Int32 budgetTypeID, out DataRow budgetRow)
        {
            // The filter reads like DATE = 'yyyy-MM-dd' AND TYPE_ID = 3. Select without a
            // row-state argument returns only current rows, so deleted rows are never found. If
            // two rows share a day and type, only the first one Select yields is returned.
            DataRow[] rows = this.Select(string.Format("{0} = '{1}' AND {2} = {3}",
                Budget.DATE_FIELD, date.ToString("yyyy-MM-dd"),
                Budget.TYPE_ID_FIELD, budgetTypeID));
            if (rows.Length > 0)
            {
                budgetRow = rows[0];
                return true;
            }
            budgetRow = null;
            return false;
        }

        /// <summary>
        /// navrati row z tabulky
        /// </summary>
        /// <param name="date">datum polozky</param>
        /// <param name="budgetRows">vrateny zoznam</param>
        /// <param name="includePredefinedRows">ci chcem brat do uvahi aj preddefinovane rows</param>
        /// <returns>true ak row existuje</returns>
        public bool FindDateRows(DateTime date, out DataRow[] budgetRows, bool includePredefinedRows)
        {
            DataRow[] rows;
            if (includePredefinedRows)
            {
                rows = this.Select(string.Format("{0} = '{1}'",
                    Budget.DATE_FIELD, date.ToString("yyyy-MM-dd")));
            }
            else
            {
                // When predefined rows are excluded, rows whose TYPE_ID is 1 or 2 are filtered
                // out; any other type on that day is returned.
                rows = this.Select(string.Format("{0} = '{1}' AND {2} <> {3} AND {2} <> {4}",
                    Budget.DATE_FIELD, date.ToString("yyyy-MM-dd"),
                    Budget.TYPE_ID_FIELD, 1, 2));

            }

            if (rows.Length > 0)
            {
                budgetRows = rows;
                return true;
            }
            // No match gives null, not an empty array, so callers must check the return value
            // before using budgetRows.
            budgetRows = null;
            return false;
        }

        public DataRow AddNewRow(Int32 departmentID, DateTime date, Int32 typeID, decimal value, string currency)
        {
            DataRow newRow = this.NewRow();
            newRow[Budget.DEP_ID_FIELD] = departmentID;
            newRow[Budget.DATE_FIELD] = date;
            newRow[Budget.TYPE_ID_FIELD] = typeID;
            newRow[Budget.VALUE_FIELD] = value;
            // A null currency is stored as DBNull, and SORT_FIELD is left empty until
            // FillSortFieldByCommonCurrency runs.
            newRow[Budget.CURRENCY_NAME_FIELD] = currency == null ? DBNull.Value : (object)currency;            
            Rows.Add(newRow);
            return newRow;
        }

        public DataRow AddUpdateRow(Int32 departmentID, DateTime date, Int32 typeID, object value, string currency)
        {
            DataRow row;
            // DBNull means the caller wants the entry cleared. Any other value updates the
            // existing row for that day and type, or inserts a new one.
            if (value != DBNull.Value)
            {
                if (FindDateRow(date, typeID, out row))
                {
                    row[Budget.VALUE_FIELD] = value;
                    row[Budget.CURRENCY_NAME_FIELD] = currency;
                }
                else
                {
                    // The cast unboxes, so value must be a boxed decimal. A boxed double or int
                    // throws InvalidCastException here.
                    row = AddNewRow(departmentID, date, typeID, (decimal)value, currency);
                }
            }
            else
            {
                if (FindDateRow(date, typeID, out row))
                {
                    // Delete marks the row Deleted, or removes it at once if it was only Added.
                    // Later FindDateRow calls no longer see it.
                    row.Delete();
                }
            }
            // Returns null when the value is DBNull and no row existed. After a deletion it
            // returns the deleted row.
            return row;
        }

        public bool FindDateValue(DateTime date, Int32 budgetTypeID, out decimal value)
        {
            object valObject;
            bool result = FindDateValue(date, budgetTypeID, out valObject);
            // A missing row yields 0 together with false, so only the return value separates "no
            // entry" from a stored zero.
            value = valObject != DBNull.Value ? (decimal)valObject : 0M;
            return result;
        }

        public bool FindDateValue(DateTime date, Int32 budgetTypeID, out object value)
        {
            DataRow row;
            if (FindDateRow(date, budgetTypeID, out row))
            {
                // The object overload reports a missing row as DBNull.Value, which the decimal
                // wrappers test for.
                value = (decimal)row[VALUE_FIELD];
                return true;
            }
            else
            {
                value = DBNull.Value;
            }
            return false;
        }

        public bool FindDateValue(DateTime date, Int32 budgetTypeID, string convertToCurrency, Countries countries, out decimal value)
        {
            object valObject;
            string origCurrency;
            bool result = FindDateValueAndCurrency(date, budgetTypeID, convertToCurrency, countries, out valObject, out origCurrency);
            value = valObject != DBNull.Value ? (decimal)valObject : 0M;
            return result;
        }

        public bool FindDateValue(DateTime date, Int32 budgetTypeID, string convertToCurrency, Countries countries, out object value)
        {
            string origCurrency;
            return FindDateValueAndCurrency(date, budgetTypeID, convertToCurrency, countries, out value, out origCurrency);
        }

        public bool FindDateValueAndCurrency(DateTime date, Int32 budgetTypeID, string convertToCurrency, Countries countries, out decimal value, out string originalCurrency)
        {
            object valObject;
            bool result = FindDateValueAndCurrency(date, budgetTypeID, convertToCurrency, countries, out valObject, out originalCurrency);
            value = valObject != DBNull.Value ? (decimal)valObject : 0M;
            return result;
        }

        public bool FindDateValueAndCurrency(DateTime date, Int32 budgetTypeID, string convertToCurrency, Countries countries, out object value, out string originalCurrency)
        {
            DataRow row;
            if (FindDateRow(date, budgetTypeID, out row))
            {
                originalCurrency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                // The row's currency name is mapped to a country code, and the amount is converted
                // from that country to convertToCurrency. The value passes through double, so it
                // keeps only double precision before it is cast back to decimal.
                string fromCountryCode = CommonFunctions.GetCountryCodeFromCurrency(originalCurrency, countries);
                value = (decimal)CommonFunctions.ConvertMoney(fromCountryCode, (double)(decimal)row[VALUE_FIELD], convertToCurrency, countries);
                return true;
            }
            else
            {
                value = DBNull.Value;
                // On a miss the original currency is null and the value is DBNull, which the
                // decimal overload turns into 0.
                originalCurrency = null;
            }
            return false;
        }

        public static bool IsBudgetTypePredefined(DataRow budgetRow, BudgetTypes budgetTypes)
        {
            DataRow budgetTypeRow = GetBudgetType(budgetRow, budgetTypes);
            return BudgetTypes.IsPredefined(budgetTypeRow);
        }

        public static DataRow GetBudgetType(DataRow budgetRow, BudgetTypes budgetTypes)
        {
            int budgetTypeID = (int)budgetRow[TYPE_ID_FIELD];
            // The budget row's TYPE_ID is used as the primary key for Rows.Find, which returns
            // null when no type row has that id.
            return budgetTypes.Rows.Find(budgetTypeID);
        }

        public bool IsFilled(Int32 budgetTypeID, DateTime startDate, DateTime endDate)
        {
            // Both ends of the range are inclusive. A row on startDate or on endDate counts as
            // filled.
            DataRow[] rows = this.Select(string.Format("{0} = {1} AND ({2} >= '{3}' AND {2} <= '{4}')",
                Budget.TYPE_ID_FIELD, budgetTypeID, Budget.DATE_FIELD,
                startDate.ToString("yyyy-MM-dd"),
                endDate.ToString("yyyy-MM-dd")));
            return rows.Length > 0;
        }

        public bool HasCommonCurrency(out string commonCurrency)
        {
            // Rows without a currency are ignored. For EUR, empty, EUR the result is true with
            // "EUR". For EUR, USD it is false, but commonCurrency is left as "EUR". With no
            // currencies at all it is false with null.
            commonCurrency = null;

            foreach (DataRow row in this.Rows)
            {
                // Deleted rows are skipped because reading their current values throws
                // DeletedRowInaccessibleException.
                if (row.RowState != DataRowState.Deleted)
                {
                    string currency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    if (currency != null)
                    {
                        if (commonCurrency == null)
                            commonCurrency = currency;
                        else if (commonCurrency != currency)
                            return false;
                    }
                }
            }
            return commonCurrency != null;
        }

        public string FindMostCommonCurrency()
        {
            IDictionary<string, int> currencyCounts = new Dictionary<string,int>();

            foreach (DataRow row in this.Rows)
            {
                if (row.RowState != DataRowState.Deleted)
                {
                    string currency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    if (currency != null)
                    {
                        if (currencyCounts.ContainsKey(currency))
                            currencyCounts[currency]++;
                        else
                            currencyCounts.Add(currency, 1);
                    }
                }
            }

            int maxCount = 0;
            string maxCurrency = null;
            foreach (KeyValuePair<string, int> pair in currencyCounts)
            {
                // The comparison is strict, so on a tie such as EUR 3 and USD 3 the currency
                // enumerated first from the dictionary wins. If no row has a currency, null is
                // returned.
                if (pair.Value > maxCount)
                {
                    maxCount = pair.Value;
                    maxCurrency = pair.Key;
                }
            }

            return maxCurrency;
        }

        public void FillSortFieldByCommonCurrency(string commonCurrency)
        {
            if (commonCurrency != null)
            {
                foreach (DataRow row in this.Rows)
                {
                    if (row.RowState == DataRowState.Deleted)
                        continue;
                    string currency = DataHelper.ToString(row[CURRENCY_NAME_FIELD]);
                    DataRowState state = row.RowState;
                    // Matching rows get "1" and all others get "2", including rows with no
                    // currency. An ascending sort on this text column therefore puts the common
                    // currency first.
                    row[SORT_FIELD] = commonCurrency.Equals(currency) ? "1" : "2";
                    // Setting the sort key would otherwise mark unchanged rows as Modified.
                    // AcceptChanges restores Unchanged for those rows, while Added or Modified
                    // rows keep their pending changes.
                    if (state == DataRowState.Unchanged)
                    {
                        row.AcceptChanges();
                    }
                }
            }
        }
    }
}
