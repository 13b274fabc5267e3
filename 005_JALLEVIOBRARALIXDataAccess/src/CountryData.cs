namespace JALLEVIO.BRARALIX.DataAccess
{
	using System;
	using System.Data;
	using System.Data.SqlClient;
	using System.Drawing;
	using System.Drawing.Imaging;
	using JALLEVIO.BRARALIX.Common;
	using JALLEVIO.BRARALIX.Common.Data;

	/// <summary>
	/// Data access layer used for accessing Countries table. It
	/// has methods for selecting, inserting, updating and deleting
	/// records from this table.
	/// </summary>
	public class CountryData
	{
		/// <summary>
		/// Constant for the ORIGINAL_COUNTRY_CODE parameter in SQL SP.
		/// </summary>
		public const string ORIGINAL_COUNTRY_CODE_PARAM = "@ORIGINAL_COUNTRY_CODE";

		/// <summary>
		/// Constant for the COUNTRY_CODE parameter in SQL SP.
		/// </summary>
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";

		/// <summary>
		/// Constant for the TRANS_COUNTRY parameter in SQL SP.
		/// </summary>
		public const string TRANS_COUNTRY_PARAM = "@TRANS_COUNTRY";

		/// <summary>
		/// Constant for the NAME parameter in SQL SP.
		/// </summary>
		public const string NAME_PARAM = "@NAME";

		/// <summary>
		/// Constant for the CURRENCY_NAME parameter in SQL SP.
		/// </summary>
		public const string CURRENCY_NAME_PARAM = "@CURRENCY_NAME";

		/// <summary>
		/// Constant for the IS_DEFAULT parameter in SQL SP.
		/// </summary>
		public const string IS_DEFAULT_PARAM = "@IS_DEFAULT";

		/// <summary>
		/// Constant for the ICON parameter in SQL SP.
		/// </summary>
		public const string ICON_PARAM = "@ICON";

		/// <summary>
		/// Constant for the RATE_TO_EUR parameter in SQL SP.
		/// </summary>
		public const string RATE_TO_EUR_PARAM = "@RATE_TO_EUR";


		#region Instance Variables

		/// <summary>
		/// Commands are cached per instance and reused, with values cleared between calls.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Each instance owns its connection; Fill opens and closes it when it is not already open.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		#endregion Instance variables

		#region Constructors

		/// <summary>
		/// Constructor. Initializes the dataAdapter object.
		/// </summary>
		public CountryData()
		{
			// Create data adapter for this table.
			this.dataAdapter = new SqlDataAdapter();
			// Maps the default result set name onto the COUNTRIES table of the typed set.
			dataAdapter.TableMappings.Add("Table", "COUNTRIES");
		}

		#endregion Constructors

		#region Query methods

		// Get select stored procedure
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (this.selectCommand == null)
			{
				this.selectCommand = new SqlCommand("[GetCountries]");
				this.selectCommand.CommandType = CommandType.StoredProcedure;
				// Country code and translation country are both two-character filters; longer
				// values are truncated.
				SqlParameter country_codeParam = this.selectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2);
				SqlParameter trans_countryParam = this.selectCommand.Parameters.Add(TRANS_COUNTRY_PARAM, SqlDbType.NVarChar, 2);
			}
			else
			{
				// Clearing prevents a country code from a single-country lookup leaking into a
				// later all-countries call.
				DataAccessHelper.CleanCommandParameters(this.selectCommand);
			}

			this.selectCommand.Connection = conn;
			return this.selectCommand;
		} // getSelectCommand()

		// Retrieve all records from the database table
		public Countries GetCountries(string transCountry)
		{
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			// Only the translation country is set, so the country code filter is cleared and all
			// countries are requested.
			this.dataAdapter.SelectCommand.Parameters[CountryData.TRANS_COUNTRY_PARAM].Value = transCountry;
			Countries countries = new Countries();
			this.dataAdapter.Fill(countries);
			return countries;
		} // GetCountries()

		// Retrieve a specific record from database table based on ID
		public Countries GetCountries(string country_code, string transCountry)
		{
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			this.dataAdapter.SelectCommand.Parameters[CountryData.COUNTRY_CODE_PARAM].Value = country_code;
			// Both filters are set, giving one country with its name in the requested translation.
			this.dataAdapter.SelectCommand.Parameters[CountryData.TRANS_COUNTRY_PARAM].Value = transCountry;
			Countries countries = new Countries();
			this.dataAdapter.Fill(countries);
			return countries;
		} // GetCountries()

		#endregion Query methods

		#region Update methods

		// Get insert stored procedure
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.insertCommand == null)
			{
				this.insertCommand = new SqlCommand("[InsertCountries]");
				this.insertCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter country_codeParam = this.insertCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				// The NAME parameter is bound to the NAME column despite the variable name.
				SqlParameter transCountryParam = this.insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				// Currency name is limited to three characters by the parameter size.
				SqlParameter currency_nameParam = this.insertCommand.Parameters.Add(CURRENCY_NAME_PARAM, SqlDbType.NVarChar, 3, "CURRENCY_NAME");
				SqlParameter is_defaultParam = this.insertCommand.Parameters.Add(IS_DEFAULT_PARAM, SqlDbType.Bit, 1, "IS_DEFAULT");
				// Icon is sent as Image with maximum size so images of any length up to the type
				// limit pass without truncation.
				SqlParameter iconParam = this.insertCommand.Parameters.Add(ICON_PARAM, SqlDbType.Image, Int32.MaxValue, "ICON");
				// Rate is SmallMoney, which holds four decimal places and a limited range; values
				// outside it fail on send.
				SqlParameter rateToEurParam = this.insertCommand.Parameters.Add(RATE_TO_EUR_PARAM, SqlDbType.SmallMoney, 4, "RATE_TO_EUR");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.insertCommand);
			}

			this.insertCommand.Connection = conn;
			this.insertCommand.Transaction = trans;
			return this.insertCommand;
		} // getInsertCommand()

		// Get update stored procedure
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.updateCommand == null)
			{
				this.updateCommand = new SqlCommand("[UpdateCountries]");
				this.updateCommand.CommandType = CommandType.StoredProcedure;
				// The original country code locates the record, so a country code can be changed
				// through an update.
				SqlParameter originalCountry_codeParam = this.updateCommand.Parameters.Add(ORIGINAL_COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				originalCountry_codeParam.SourceVersion = DataRowVersion.Original;
				// The current country code is sent alongside the original so the procedure can
				// rename the key.
				SqlParameter country_codeParam = this.updateCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
				SqlParameter transCountryParam = this.updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				SqlParameter currency_nameParam = this.updateCommand.Parameters.Add(CURRENCY_NAME_PARAM, SqlDbType.NVarChar, 3, "CURRENCY_NAME");
				SqlParameter is_defaultParam = this.updateCommand.Parameters.Add(IS_DEFAULT_PARAM, SqlDbType.Bit, 1, "IS_DEFAULT");
				SqlParameter iconParam = this.updateCommand.Parameters.Add(ICON_PARAM, SqlDbType.Image, Int32.MaxValue, "ICON");
				SqlParameter rateToEurParam = this.updateCommand.Parameters.Add(RATE_TO_EUR_PARAM, SqlDbType.SmallMoney, 4, "RATE_TO_EUR");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.updateCommand);
			}

			this.updateCommand.Connection = conn;
			this.updateCommand.Transaction = trans;
			return this.updateCommand;
		} // getUpdateCommand()

		// Get delete stored procedure
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.deleteCommand == null)
			{
				this.deleteCommand = new SqlCommand("[DeleteCountries]");
				this.deleteCommand.CommandType = CommandType.StoredProcedure;
				// Delete takes the country code from the row being deleted; the adapter supplies
				// original values for deleted rows.
				SqlParameter country_codeParam = this.deleteCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NVarChar, 2, "COUNTRY_CODE");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.deleteCommand);
			}

			this.deleteCommand.Connection = conn;
			this.deleteCommand.Transaction = trans;
			return this.deleteCommand;
		} // getDeleteCommand()

		// Update records in the database
		public void UpdateCountries(JALLEVIO.BRARALIX.Common.Data.Countries countries)
		{
			this.UpdateCountries(countries, null);
		} // UpdateCountries()

		// Update records in the database using a transaction. This method requires the calling 
		// method to pass the tranasaction to be used when accessing SQL Command methods.
		public void UpdateCountries(JALLEVIO.BRARALIX.Common.Data.Countries countries, SqlTransaction trans)
		{
			/* If trans is null, uses the connection object to get the connection, otherwise gets the connection from the transaction. */
			SqlConnection connection = (trans == null) ? this.conn : trans.Connection;
			
			// All three commands share the connection and transaction so a change set is applied
			// as one unit when a transaction is given.
			this.dataAdapter.InsertCommand = this.getInsertCommand(connection, trans);
			this.dataAdapter.UpdateCommand = this.getUpdateCommand(connection, trans);
			this.dataAdapter.DeleteCommand = this.getDeleteCommand(connection, trans);

			DataHelper.UpdateSafely(this.dataAdapter, countries);
		} // UpdateCountries()

		/// <summary>
		/// Delete the specific Countries from the database
		/// </summary>
		/// <param name="country_code">The country_code to be deleted.</param>
		public void DeleteCountries(string country_code)
		{
			// Direct delete reuses the adapter's delete command with an explicit value and no
			// transaction.
			SqlCommand cmd = this.getDeleteCommand(this.conn, null);
			cmd.Parameters[CountryData.COUNTRY_CODE_PARAM].Value = country_code;

			try
			{
				// Opened only for this statement; the finally block closes it even if the
				// procedure fails.
				this.conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				this.conn.Close();
			}
		} // DeleteCountries()

		#endregion Update methods
	}
}
