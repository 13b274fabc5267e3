using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Data.SqlClient;
using System.Text;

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
		/// Splits a comma-separated id list that is longer than size into lists that fit, as a
		/// parameter of that size would cut it. A list that fits is returned unchanged.
		/// </summary>
		public static IList<string> SplitIDList(string ids, int size)
		{
			if (ids == null  ||  ids.Length <= size) return new string[] { ids };

			List<string> parts = new List<string>();
			StringBuilder part = new StringBuilder();
			foreach (string id in ids.Split(','))
			{
				if (part.Length > 0  &&  part.Length + 1 + id.Trim().Length > size)
				{
					parts.Add(part.ToString());
					part.Length = 0;
				}
				if (part.Length > 0) part.Append(",");
				part.Append(id.Trim());
			}
			parts.Add(part.ToString());
			return parts;
		}

		/// <summary>
		/// Fills the table once for each part of the id list that fits the id parameter of the
		/// adapter's select command. The other parameters must be set before the call.
		/// </summary>
		public static void FillByIDList(SqlDataAdapter dataAdapter, string idsParam, string ids, DataTable table)
		{
			foreach (string part in SplitIDList(ids, dataAdapter.SelectCommand.Parameters[idsParam].Size))
			{
				dataAdapter.SelectCommand.Parameters[idsParam].Value = part;
				dataAdapter.Fill(table);
			}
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
