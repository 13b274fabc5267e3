using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	///  business level class that handles the manipulations for Budget
	/// </summary>
	public class BudgetSystem
	{
		private BudgetData data = new BudgetData();
		private BudgetRealSaleData realSaleData = new BudgetRealSaleData();
		private BudgetTypeData typeData = new BudgetTypeData();

		/// <summary>
		/// Gets the BudgetTypes of the Database.
		/// </summary>
		/// <param name="countryCode">
		/// Country Code to acquire the translated names of the Budget Types table.
		/// </param>
		/// <returns>BudgetTypes containing all the budget types of the Database</returns>
		public BudgetTypes GetBudgetTypes(string countryCode)
		{
			return typeData.GetBudgetTypes(countryCode);
		}
		/// <summary>
		/// Updates the BudgetTypes tables.
		/// </summary>
		/// <param name="budgetTypes">BudgetTypes table to update.</param>
		/// <param name="translations">
		///		The reference to the translations table for changes in TYPE_IDs that will occur. 
		///</param>
		/// <param name="transaction">
		///		The SQL transaction that will be used when updatig the tables.
		/// </param>
		/// <remarks>
		///		Deleted rows in the BudgetTypes table cause the deletion of the caption mappings in the
		///		translations table (the TYPE_ID of the rows)
		/// </remarks>
		public void UpdateBudgetTypes(
			BudgetTypes budgetTypes, ref Translations translations, SqlTransaction transaction)
		{
			// Changes are captured before the save so that inserted rows can be mapped from
			// temporary to saved TYPE_IDs.
			Hashtable inserted_rows, updated_rows, deleted_rows;
			DataHelper.GetChangedRowTables(
				budgetTypes, BudgetTypes.TYPE_ID_FIELD,
				out inserted_rows, out updated_rows, out deleted_rows);


			// The caller owns the transaction, so nothing is committed or rolled back here.
			typeData.UpdateBudgetTypes(budgetTypes, transaction);
			
			// reflect changes to translation table
			translations.UpdateValueIDs(TranslationTypes.BUDGET, inserted_rows, BudgetTypes.TYPE_ID_FIELD);
		
			// This log entry is written before the caller commits, so it stays even if the caller
			// later rolls back.
			LogSystem.AddAsChangesToMemLog("Budget types",
				inserted_rows, updated_rows, deleted_rows);

		}

		/// <summary>
		/// Gets the Budget regarding a specified Department and Date Range from the Database.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that the Budget must correspond to.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <returns>
		/// Budget containing the rows corresponding to the Department and Date Interval specified.
		/// </returns>
		public Budget GetBudget(int depID, DateTime startDate, DateTime endDate)
		{
			Budget budget = data.GetBudget(depID, startDate, endDate);
			// DepartmentID is set on the result because the data layer gets the ID only as a query
			// filter.
			budget.DepartmentID = depID;
			return budget;
		}

		/// <summary>
		/// Gets the Budget regarding a specified Department, Date Range and Budget Type from the Database.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that the Budget must correspond to.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="typeID">
		/// Specifies the Budget Type that the Budget type must correspond to.
		/// </param>
		/// <returns>
		/// Budget containing the rows corresponding to the Department, Date Interval and Type specified.
		/// </returns>
		public Budget GetBudget(int depID, DateTime startDate, DateTime endDate, int typeID)
		{
			Budget budget = data.GetBudget(depID, startDate, endDate, typeID);
			budget.DepartmentID = depID;
			return budget;
		}

		/// <summary>
		/// Merges rows that share department, date and type but differ in currency into one row per
		/// group, converting the extra values into the currency of the first row in sort order. For
		/// example, rows of 100 in one currency and 50 in another become one row of 100 plus 50
		/// converted, and the second row is deleted.
		/// </summary>
		private void joinDepartmentCurrencies(ref Budget budgetUnderDepSum, Countries countries) 
		{
			// Create a view for sorted results
			DataView dataView = new DataView(budgetUnderDepSum);
			// Find most common currency
			string commonCurrency = budgetUnderDepSum.FindMostCommonCurrency();
			// Fill sort field with not common rows with a low number
			budgetUnderDepSum.FillSortFieldByCommonCurrency(commonCurrency);
			// Sort results
			dataView.Sort = string.Format("{0},{1},{2},{3}", 
				Budget.DEP_ID_FIELD, Budget.DATE_FIELD, "TYPE_ID", Budget.SORT_FIELD);

			// The -1 and DateTime.MinValue starting values make the first row always start a new
			// group.
			DataRow lastRow = null;
			int lastDepID = -1;
			DateTime lastDate = DateTime.MinValue;
			int lastTypeID = -1;
			string lastCurrency = null;

			foreach (DataRowView rowView in dataView)
			{
				DataRow currentRow = rowView.Row;
				int currentDepID = (int)currentRow[Budget.DEP_ID_FIELD];
				DateTime currentDate = (DateTime)currentRow[Budget.DATE_FIELD];
				int currentTypeID = (int)currentRow["TYPE_ID"];
				string currentCurrency = DataHelper.ToString(currentRow[Countries.CURRENCY_NAME_FIELD]);
				
				// A new group starts whenever department, date or type changes; its first row
				// takes every later value in a different currency.
				if (currentDepID != lastDepID || lastDate != currentDate || lastTypeID != currentTypeID)
				{
					lastRow = currentRow;
					lastDepID = currentDepID;
					lastDate = currentDate;
					lastTypeID = currentTypeID;
					lastCurrency = currentCurrency;
				}
				else if (lastCurrency != currentCurrency)
				{
					decimal currentValue = (decimal)currentRow[Budget.VALUE_FIELD];
					string countryCode = CommonFunctions.GetCountryCodeFromCurrency(currentCurrency, countries);
					
					// convert value to last currency
					double convertedValue = CommonFunctions.ConvertMoney(countryCode, (double)currentValue, lastCurrency, countries);
					// Value passes through double for the conversion, so the sum can lose decimal
					// precision.
					lastRow[Budget.VALUE_FIELD] = (decimal)lastRow[Budget.VALUE_FIELD] + (decimal)convertedValue;	// Join rows
					// Delete only marks the row; the view skips deleted rows, and since the data
					// is not saved from here the mark only hides the row.
					currentRow.Delete();	// hide row (will be handled by presentation layer)
				}
			}
		}

		/// <summary>
		/// Same merge as the Budget overload, but real sales have no type, so groups are department
		/// and date only.
		/// </summary>
		private void joinDepartmentCurrencies(ref BudgetRealSale budgetRealSaleUnderDepSum, Countries countries) 
		{
			// Create a view for sorted results
			DataView dataView = new DataView(budgetRealSaleUnderDepSum);
			// Find most common currency
			string commonCurrency = budgetRealSaleUnderDepSum.FindMostCommonCurrency();
			// Fill sort field with not common rows with a low number
			budgetRealSaleUnderDepSum.FillSortFieldByCommonCurrency(commonCurrency);
			// Sort results
			dataView.Sort = string.Format("{0},{1},{2}", Budget.DEP_ID_FIELD, Budget.DATE_FIELD, Budget.SORT_FIELD);

			DataRow lastRow = null;
			int lastDepID = -1;
			DateTime lastDate = DateTime.MinValue;
			string lastCurrency = null;

			foreach (DataRowView rowView in dataView)
			{
				DataRow currentRow = rowView.Row;
				int currentDepID = (int)currentRow[Budget.DEP_ID_FIELD];
				DateTime currentDate = (DateTime)currentRow[Budget.DATE_FIELD];
				string currentCurrency = DataHelper.ToString(currentRow[Countries.CURRENCY_NAME_FIELD]);
				
				// A new group starts on a change of department or date.
				if (currentDepID != lastDepID || lastDate != currentDate)
				{
					lastRow = currentRow;
					lastDepID = currentDepID;
					lastDate = currentDate;
					lastCurrency = currentCurrency;
				}
				else if (lastCurrency != currentCurrency)
				{
					decimal currentValue = (decimal)currentRow[BudgetRealSale.VALUE_FIELD];
					string countryCode = CommonFunctions.GetCountryCodeFromCurrency(currentCurrency, countries);
					
					// convert value to last currency
					double convertedValue = CommonFunctions.ConvertMoney(countryCode, (double)currentValue, lastCurrency, countries);
					lastRow[BudgetRealSale.VALUE_FIELD] = (decimal)lastRow[BudgetRealSale.VALUE_FIELD] + (decimal)convertedValue;	// Join rows
					// The row is only marked deleted; later GetChanges calls on this table will
					// report it.
					currentRow.Delete();	// hide row (will be handled by presentation layer)
				}
			}
		}

		/// <summary>
		/// Gets the Budget regarding a specified Department and Date Range from the Database.
		/// In this method also the budget of the departments under the specified department are calculated.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that budget under department sum is to be calculated.
		/// </param>
		/// <param name="includeThisDepartment">
		/// Specified if budget sum of the parent department should be included in the results.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <returns>
		/// Budget containing the rows corresponding to the Department and Date Interval specified including
		/// the budget of the departments beneath it.
		/// </returns>
		public Budget GetBudgetUnderDepSum(int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate, Countries countries)
		{
			Budget budgetUnderDepSum = data.GetBudgetUnderDepSum(depID, includeThisDepartment, startDate, endDate);
			budgetUnderDepSum.DepartmentID = depID;
			// Currencies are merged after DepartmentID is set, so the returned table already has
			// one target row per group.
			this.joinDepartmentCurrencies(ref budgetUnderDepSum, countries);
			return budgetUnderDepSum;
		}

		/// <summary>
		/// Gets the Budget regarding a specified Department, Date Range and Type from the Database.
		/// In this method also the budget of the departments under the specified department are calculated.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that budget under department sum is to be calculated.
		/// </param>
		/// <param name="includeThisDepartment">
		/// Specified if budget sum of the parent department should be included in the results.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="typeID">
		/// Specifies the Budget Type that the Budget type must correspond to.
		/// </param>
		/// <returns>
		/// Budget containing the rows and type corresponding to the Department, Date Interval specified and Type including
		/// the budget of the departments beneath it.
		/// </returns>
		public Budget GetBudgetUnderDepSum(int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate, Countries countries, int typeID)
		{
			Budget budgetUnderDepSum = data.GetBudgetUnderDepSum(depID, includeThisDepartment, startDate, endDate, typeID);
			budgetUnderDepSum.DepartmentID = depID;
			joinDepartmentCurrencies(ref budgetUnderDepSum, countries);
			return budgetUnderDepSum;
		}

		/// <summary>
		/// Gets the BudgetRealSale regarding a specified Department and Date Range from the Database.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that the Budget Real Sale must correspond to.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <returns>
		/// BudgetRealSale containing the rows corresponding to the Department and Date Interval specified.
		/// </returns>
		public BudgetRealSale GetBudgetRealSale(int depID, DateTime startDate, DateTime endDate)
		{
			BudgetRealSale budgetRealSale = realSaleData.GetBudgetRealSale(depID, startDate, endDate);
			budgetRealSale.DepartmentID = depID;
			return budgetRealSale;
		}

		/// <summary>
		/// Gets the BudgetRealSale regarding a specified Department and Date Range from the Database.
		/// </summary>
		/// <param name="depID">
		/// Determines the Department that budget under department sum is to be calculated.
		/// </param>
		/// <param name="includeThisDepartment">
		/// Specified if budget sum of the parent department should be included in the results.
		/// </param>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <returns>
		/// BudgetRealSale containing the rows corresponding to the Department and Date Interval specified including
		/// the budget of the departments beneath it.
		/// </returns>
		public BudgetRealSale GetBudgetRealSaleUnderDepSum(int depID, bool includeThisDepartment, DateTime startDate, DateTime endDate, Countries countries)
		{
			BudgetRealSale budgetRealSaleUnderDepSum = 
				realSaleData.GetBudgetRealSaleUnderDepSum(depID, includeThisDepartment, startDate, endDate);
			budgetRealSaleUnderDepSum.DepartmentID = depID;
			this.joinDepartmentCurrencies(ref budgetRealSaleUnderDepSum, countries);
			return budgetRealSaleUnderDepSum;
		}

		/// <summary>
		/// Saves the new Budget and BudgetRealSale data of the specified Department of all Date range and Budget Type included in the 
		/// Database. 
		/// Firstly all previous Budget and BudgetRealSale data of the specified Department is deleted.
		/// After that all new Budget and BudgetRealSale rows are inserted in the Database.
		/// </summary>
		/// <param name="startDate">
		/// Specifies the start date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="endDate">
		/// Specifies the end date of the period that the Date column must be included in to return the row.
		/// </param>
		/// <param name="budget">New Budget data to be saved.</param>
		/// <param name="budgetRealSale">New BudgetRealSale data to be saved</param>
		public void SaveNewBudget(int departmentID, DateTime startDate, DateTime endDate, Budget budget, BudgetRealSale budgetRealSale)
		{
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			SqlTransaction transaction = connection.BeginTransaction();

			try 
			{
				// endDate is pushed to 23:59:59 of that day so rows dated any time on the last day
				// are removed too.
				data.DeleteBudget(departmentID, startDate, endDate.AddDays(1).AddSeconds(-1), transaction);
				realSaleData.DeleteBudgetRealSale(departmentID, startDate, endDate.AddDays(1).AddSeconds(-1), transaction);

				// Empty tables are not sent, but the deletes above still run, so saving empty data
				// clears the range.
				if (budget.Rows.Count > 0)
				{ 
					data.SaveNewBudget(budget, transaction); 
				}
				if (budgetRealSale.Rows.Count > 0) 
				{
					realSaleData.SaveNewBudgetRealSale(budgetRealSale, transaction);
				}

				transaction.Commit();
				// The log is written only after a successful commit.
				LogSystem.AddToMemLog("Budget", LogActionType.Updated, 
					"Departments", departmentID);
			}
			catch (Exception ex) 
			{
				transaction.Rollback();
				throw ex;				
			}
			finally
			{	
				connection.Close();
			}
		}
		/// <summary>
		/// Saves the budget and budget real sale data changes to the database.
		/// </summary>
		/// <param name="budget">
		/// The budget rows containing budget chages. Changes are determined automatically
		/// through the changed_items of the rows.
		/// </param>
		/// <param name="budgetRealSale">
		/// The budgetRealSale rows containing budget chages. Changes are determined automatically
		/// through the changed_items of the rows.
		/// </param>
		public void SaveBudget(int departmentID, ref Budget budget, ref BudgetRealSale budgetRealSale)
		{
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			SqlTransaction transaction = connection.BeginTransaction();

			try 
			{
				DataTable changes;

				// GetChanges returns null when nothing changed, so each table is checked before
				// looping.
				changes = budget.GetChanges();
				if (changes != null)
				{
					foreach (DataRow row in changes.Rows)
					{
						DateTime date;
						int typeID;
						// Deleted rows only expose their Original version; reading the Current
						// version would throw.
						if (row.RowState == DataRowState.Deleted)
						{
							date = (DateTime)row[Budget.DATE_FIELD, DataRowVersion.Original];
							typeID = (int)row["TYPE_ID", DataRowVersion.Original];
						}
						else
						{
							date = (DateTime)row[Budget.DATE_FIELD];
							typeID = (int)row["TYPE_ID"];
						}

						// Every change is saved as delete-then-insert for that day and type, so an
						// edit replaces what was there and only one row is left per day and type.
						data.DeleteBudget(departmentID, date, date.AddDays(1).AddSeconds(-1), typeID, transaction);

						if (row.RowState != DataRowState.Deleted)
						{
							decimal value = (decimal)row[Budget.VALUE_FIELD];
							// The currency name is passed on as countryCode to the insert.
							string countryCode = DataHelper.ToString(row[Countries.CURRENCY_NAME_FIELD]);

							data.InsertBudget(departmentID, date, typeID, value, countryCode, transaction);
						}
					}
				}

				changes = budgetRealSale.GetChanges();
				if (changes != null)
				{
					foreach(DataRow row in changes.Rows)
					{
						DateTime date;
						if (row.RowState == DataRowState.Deleted)
						{
							date = (DateTime)row[Budget.DATE_FIELD, DataRowVersion.Original];
						}							
						else
						{
							date = (DateTime)row[Budget.DATE_FIELD];
						}

						// Real sales are replaced per department and day, with no type.
						realSaleData.DeleteBudgetRealSale(departmentID, date, date.AddDays(1).AddSeconds(-1), transaction);

						if (row.RowState != DataRowState.Deleted)
						{
							decimal value = (decimal)row[Budget.VALUE_FIELD];
							string countryCode = DataHelper.ToString(row[Countries.CURRENCY_NAME_FIELD]);

							realSaleData.InsertBudgetRealSale(departmentID, date, value, countryCode, transaction);
						}
					}
				}

				transaction.Commit();
				LogSystem.AddToMemLog("Budget", LogActionType.Updated, 
					"Departments", departmentID);

				// AcceptChanges runs only after commit, so on failure the rows keep their states
				// and can be saved again.
				budget.AcceptChanges();
				budgetRealSale.AcceptChanges();
			}
			catch (Exception ex) 
			{
				transaction.Rollback();
				// "throw ex" resets the stack trace to this line.
				throw ex;				
			}
			finally
			{	
				connection.Close();
			}
		}

		/// <summary>
		/// Builds the company-level change tables from the edited cells: typeID -1 marks a real
		/// sale, and types 0, -2 and -3 are skipped. Returns true when at least one change row was
		/// made.
		/// </summary>
		public bool GetBudgetCompanyChanges(
			Hashtable changedCells, Countries countries, BudgetTypes budgetTypes,
			Budget budget, BudgetRealSale budgetRealSale, 
			out Budget budgetChanges, out BudgetRealSale budgetRealSaleChanges)
		{
			budgetChanges = new Budget();
			budgetRealSaleChanges = new BudgetRealSale();

			IDictionaryEnumerator enumerator = changedCells.GetEnumerator();
			while (enumerator.MoveNext())
			{
				// get date and typeID of the changed cell
				DateTime date;
				int typeID;
				CommonFunctions.GetIDsFromKey(enumerator.Key, out date, out typeID);
				
				if (typeID == -1)	// Real sale
				{
					// Find from budget main table the department the changed date was inserted and the value that was entered

					DataRow row;
					// The found row is used without a check, so each changed cell must have a
					// matching row.
					budgetRealSale.FindDateRow(date, out row);

					int changedDepartmentID = (int)row[BudgetRealSale.DEP_ID_FIELD];
					decimal changedValue = (decimal)row[BudgetRealSale.VALUE_FIELD];
					string changedCurrencyName = DataHelper.ToString(row[Countries.CURRENCY_NAME_FIELD]);

					// add to rows that will be contained to budget for company
					budgetRealSaleChanges.AddNewRow(changedDepartmentID, date, changedValue, changedCurrencyName);

				}
				else if (typeID != 0 && typeID != -2 && typeID != -3)	// All other editable budget types
				{
					// Find from budget main table the department the changed date was inserted and the value that was entered

					DataRow row;
					budget.FindDateRow(date, typeID, out row);

					// Budget rows are read through BudgetRealSale column names, so both tables
					// must use the same column names.
					int changedDepartmentID = (int)row[BudgetRealSale.DEP_ID_FIELD];
					decimal changedValue = (decimal)row[BudgetRealSale.VALUE_FIELD];
					string changedCurrencyName = DataHelper.ToString(row[Countries.CURRENCY_NAME_FIELD]);

					// add to rows that will be contained to budget for company
					budgetChanges.AddNewRow(changedDepartmentID, date, typeID, changedValue, changedCurrencyName);
				}
			}

			return (budgetChanges.Rows.Count > 0 || budgetRealSaleChanges.Rows.Count > 0);
		}
		/// <summary>
		/// Calulates the new percentage value between the given numbers.
		/// </summary>
		/// <param name="turnover">The member of the fraction calculation that it is 100%.</param>
		/// <param name="value">The value that will be turned to percentage of the total.</param>
		/// <returns>The percentage value of the calculation.</returns>
		public static object CalcPct(object turnover, object value)
		{
			// A DBNull or zero in either argument gives DBNull instead of 0 or a divide-by-zero
			// error. Each non-null argument must be boxed as decimal, or the cast throws. Example:
			// turnover 200 and value 50 give 25.
			if (turnover != System.DBNull.Value && (decimal)turnover != 0 && value != System.DBNull.Value && (decimal)value != 0)
			{
				return (decimal)value * 100 / (decimal)turnover;
			}
			else
			{
				return System.DBNull.Value;
			}
		}

		/// <summary>
		/// Calculates the percentage of a budget type value against the turnover of the given date.
		/// </summary>
		/// <param name="valueBudgetType">
		/// The specific value budget type to be used for the value to pct calcilations.
		/// </param>
		/// <param name="budget">The budget holding the values.</param>
		/// <param name="date">The date to perform the calculations.</param>
		/// <param name="countries">The countries used for the currency conversions.</param>
		/// <returns>The new value or a null if it cannot be calculated.</returns>
		public static object CalcValuePct(
			PredefinedBudgetTypes valueBudgetType, Budget budget, DateTime date, Countries countries)
		{
			decimal turnover, value;

			// Type 1 is read as the turnover; both values are found in the configured currency
			// before the percentage is worked out.
			if (budget.FindDateValue(date, 1, Configuration.Options.ConvertToCurrency, countries, out turnover) &&
				budget.FindDateValue(date, (int)valueBudgetType, Configuration.Options.ConvertToCurrency, countries, out value))
			{
				return CalcPct(turnover, value);
			}
			else
			{
				return System.DBNull.Value;
			}
		}
	
		/// <summary>
		/// Calculates a value from the given percentage and total.
		/// </summary>
		/// <param name="turnover">The turnover value to perform the calculations at.</param>
		/// <param name="pctValue">The percentage value that will be used for the value calculation</param>
		/// <returns>The new value or a null if it cannot be calculated.</returns>
		public static object CalcValue(object turnover, object pctValue)
		{
			// Zero or DBNull in either argument gives DBNull. Example: turnover 200 at 25 percent
			// gives 50.
			if (turnover != System.DBNull.Value && (decimal)turnover != 0 && pctValue != System.DBNull.Value && (decimal)pctValue != 0)
			{
				return (decimal)turnover * (decimal)pctValue / 100 ;
			}
			else
			{
				return System.DBNull.Value;
			}
		}

		/// <summary>
		/// Calculates a value turnover from the given value and pct.
		/// </summary>
		/// <param name="value">The value of the percentage value.</param>
		/// <param name="valuePct">The percentage value.</param>
		/// <returns>The new turnover value or a null if it cannot be calculated.</returns>
		public static object CalcTurnover(object value, object valuePct)
		{
			// This reverses CalcValue: value 50 at 25 percent gives turnover 200. Zero or DBNull
			// gives DBNull.
			if (value != System.DBNull.Value && (decimal)value != 0 && valuePct != System.DBNull.Value && (decimal)valuePct != 0)
			{
				return (decimal)value * 100 / (decimal)valuePct;
			}
			else
			{
				return System.DBNull.Value;
			}
		}
	}
}
