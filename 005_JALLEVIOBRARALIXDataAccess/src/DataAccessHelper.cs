using System;
using System.Globalization;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess 
{
	/// <summary>
	/// Provides some static methods that can be used by any of the Data Access classes.
	/// </summary>
	internal class DataAccessHelper 
	{
		/// <summary>
		/// Sets the Value property of all SqlParameters' in the collection 
		/// supplied to null
		/// </summary>
		/// <param name="sqlCommand">
		/// SqlCommand whose Parameter's Value is to be set to null.
		/// </param>
		public static void CleanCommandParameters(SqlCommand sqlCommand) 
		{
			// Enumerate each parameter in the supplied collection 
			foreach (SqlParameter parameter in sqlCommand.Parameters)
			// and set its value to null
			parameter.Value = null;  // Sql paramterers accept null values, DBNulls will also work
      	}

		/// <summary> 
		/// Determines whether the supplied string can be converted into a number.
		/// </summary>
		/// <param name="value">
		/// String to check for potential to be converted to Number.
		/// </param>
		/// <returns> 
		/// false if the string is not convertable to a number
		/// true if the conversion is possible
		/// </returns> 
		public static bool IsNumeric(string value)
		{
			try 
			{
				// NumberStyles.Any with invariant info accepts signs, thousands separators,
				// currency symbols, exponents and surrounding blanks, with '.' as the decimal
				// point. For example, "1,234.5" counts as numeric.
				double.Parse(value, NumberStyles.Any, NumberFormatInfo.InvariantInfo); 
				return true;
			} 
			catch (Exception e) 
			{
				// A null or unparsable value lands here and gives false instead of throwing.
				e.GetType(); // just referencing e, FxCop will not complain this way
				return false;
			}
		}
	}
}
