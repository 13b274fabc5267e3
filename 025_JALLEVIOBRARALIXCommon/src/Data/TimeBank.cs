using System;
using System.Collections;
using System.Text;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Handles time bank information
	/// </summary>
  [System.ComponentModel.DesignerCategory("Code")]
  public class TimeBank : DataTable
  {
    #region Private constants

    /// <summary>
    /// The name of the time bank table (within the dataset)
    /// </summary>
    public const string TABLE_NAME = "TIMEBANK_PRECALC";
    /// <summary>
    /// The name of the employee id field
    /// </summary>
    public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
    /// <summary>
    /// The name of the date field
    /// </summary>
    public const string DATE_FIELD = "DATE";
    /// <summary>
    /// The name of the minutes field
    /// </summary>
    public const string MINUTES_FIELD = "MINUTES";
    /// <summary>
    /// The name of the "More Time" minutes field
    /// </summary>
    public const string MORE_TIME_MIN_FIELD = "MORE_TIME_MIN";
    #endregion

    /// <summary>
    /// Creates a new instance of the TimeBank class.
    /// </summary>
    public TimeBank() : base() { buildTable(); }

    #region Private methods

    /// <summary>
    /// Helper that builds the underlying DataTable
    /// </summary>
    private void buildTable()
    {
      TableName = TABLE_NAME;

      // EmployeeID field
      DataColumn dc = Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
      // Both key columns must be non-null because together they form the primary key.
      dc.AllowDBNull = false;

      // Date field
      DataColumn dateColumn = Columns.Add(DATE_FIELD, typeof(DateTime));
      dateColumn.AllowDBNull = false;

      // Set employee id + date to primary key
      PrimaryKey = new DataColumn[] { dc, dateColumn };

      // Minutes field
      Columns.Add(MINUTES_FIELD, typeof(int));
      // More Time Minutes field
      Columns.Add(MORE_TIME_MIN_FIELD, typeof(int));
    }
    #endregion

    #region Public methods

    /// <summary>
    /// Quickly adds a row to the table
    /// </summary>
    /// <param name="employeeID">The employee id</param>
    /// <param name="dateTime">The time bank date</param>
    /// <returns>A reference to the newly added row</returns>
    public DataRow AddNewRow(int employeeID, DateTime dateTime)
    {
      DataRow row = NewRow();

      row[EMPLOYEE_ID_FIELD] = employeeID;
      // Minutes and more-time minutes are left as DBNull in this overload.
      row[DATE_FIELD] = dateTime;

      // Commit change
      Rows.Add(row);

      return row;
    }

    /// <summary>
    /// Adds specified information as a new row to the table
    /// </summary>
    /// <param name="employeeID">The employee id</param>
    /// <param name="dateTime">The time bank date</param>
    /// <param name="minutes">The minutes value of the time bank</param>
    /// <param name="moreTimeMin">The minutes value of the "more time"-part of the time bank</param>
    /// <returns>A reference to the newly added row</returns>
    public DataRow AddNewRow(int employeeID, DateTime dateTime, int minutes, int moreTimeMin)
    {
      DataRow row = NewRow();

      row[EMPLOYEE_ID_FIELD] = employeeID;
      row[DATE_FIELD] = dateTime;
      row[MINUTES_FIELD] = minutes;
      row[MORE_TIME_MIN_FIELD] = moreTimeMin;

      // Commit change
      Rows.Add(row);

      return row;
    }

    /// <summary>
    /// Finds the row in the table with the specified employee id and date,
    /// returning null if no such row is found.
    /// </summary>
    /// <param name="employeeID">The employee id</param>
    /// <param name="date">The time bank date</param>
    /// <returns>The row in the table with the specified primary key values, or null if no such row is found</returns>
    public DataRow FindRow(int employeeID, DateTime date)
    {
      // Key values must be given in primary key order (employee id, then date); the date must
      // match exactly, including any time part.
      return Rows.Find(new object[] { employeeID, date });
    }

    /// <summary>
    /// Calculates the number of precalculated "more time" hours in the specified date range
    /// </summary>
    /// <param name="startDate">The start of the date range</param>
    /// <param name="endDate">The end of the date range</param>
    /// <returns>The number of accurued "more time" hours</returns>
    public double CountMoreTimeHours(DateTime startDate, DateTime endDate)
    {
      // The filter compares against dates written as yyyy-MM-dd, so a row dated endDate at a time
      // later than midnight falls outside the range. Rows for every employee in the table are
      // counted.
      DataRow[] rows = Select(string.Format("{0} >= '{1}' AND {0} <= '{2}'",
          DATE_FIELD, startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")));
      
      double hours = 0;
      foreach(DataRow row in rows)
      {
        // Null more-time minutes count as 0; for example 90 minutes adds 1.5 hours.
        hours += DataHelper.ToInt(row[MORE_TIME_MIN_FIELD], 0) / 60.0;
      }

      return hours;
    }

    #endregion
  }

  /// <summary>
  /// Time-bank record - records the amount of accurued time.
  /// </summary>
  public struct TimeBankRec
  {
    // In hours and fractions of hours, rounded to two decimals (secs/60/60)
    private double value;
    // In hours and fractions of hours, rounded to two decimals
    private double moreTimeValue;
    // The date period for the time bank record
    private DatePeriod period;
    // Underlying data source
    private TimeBank timeBankTable;

    /// <summary>
    /// Gets the time value as a TimeSpan. The value is rounded to the nearest second.
    /// </summary>
    public TimeSpan TimeValue { get { return TimeSpan.FromHours(value); } }

    /// <summary>
    /// The time value as a floating point number of hours, such as 1.25 hours = 1 hour and 15 minutes.
    /// The value is rounded to second accuracy.
    /// </summary>
    public double Value { get { return value; } }

    /// <summary>
    /// Gets how much more time accured than what was scheduled, as a TimeSpan value.
    /// </summary>
    public TimeSpan MoreTimeValueAsTime { get { return TimeSpan.FromHours(moreTimeValue); } }
    /// <summary>
    /// The "more time" value as a floating point number of hours, 
    /// such as 1.25 hours = 1 hour and 15 minutes.
    /// The value is rounded to second accuracy.
    /// </summary>
    public double MoreTimeValue { get { return moreTimeValue; } }

    /// <summary>
    /// Gets the time period to which the time bank record pertains.
    /// </summary>
    public DatePeriod Period { get { return period; } }

    /// <summary>
    /// Gets / sets the underlying time bank table - from this table, rows can be retrieved
    /// and updated.
    /// </summary>
    public TimeBank TimeBankTable { get { return timeBankTable; } set { timeBankTable = value; } }

    /// <summary>
    /// Creates a new instance of the TimeBankRec struct.
    /// </summary>
    /// <remarks>Does not set a reference to the underlying time bank table.</remarks>
    /// <param name="value">The value of the time bank in hours, as a floating point value</param>
    /// <param name="moreTimeValue">The more time value of the time bank in hours, as a floating point value</param>
    /// <param name="startDate">The start date of the period to which the time bank record pertains</param>
    /// <param name="endDate">The end date of the period to which the time bank record pertains</param>
    public TimeBankRec(double value, double moreTimeValue, DateTime startDate, DateTime endDate)
      : this(value, moreTimeValue, startDate, endDate, null)
    { }

    /// <summary>
    /// Creates a new instance of the TimeBankRec struct.
    /// </summary>
    /// <param name="value">The value of the time bank in hours, as a floating point value</param>
    /// <param name="moreTimeValue">The more time value of the time bank in hours, as a floating point value</param>
    /// <param name="startDate">The start date of the period to which the time bank record pertains</param>
    /// <param name="endDate">The end date of the period to which the time bank record pertains</param>
    /// <param name="timeBankTable">The underlying time bank table to which this time bank rec. refers</param>
    public TimeBankRec(double value, double moreTimeValue, DateTime startDate, DateTime endDate, TimeBank timeBankTable)
    {
      this.value = value;
      this.moreTimeValue = moreTimeValue;
      // The two dates are wrapped in a DatePeriod, so Period returns that object rather than the
      // separate dates.
      period = new DatePeriod(startDate, endDate);
      this.timeBankTable = timeBankTable;
    }
  }

  /// <summary>
  /// Small class that handles simple list of data, such as contact data types and 
  /// shift roles, with a read / write / X functionality.
  /// </summary>
  public class SimpleData
  {
    #region Private constants

    /// <summary>
    /// The name of the data types table when the table is sent from the server as an XML. 
    /// </summary>
    public const string TABLE_NAME_TYPES = "SIMPLE_DATA";
    /// <summary>
    /// The value field in the data types table.
    /// </summary>
    public const string TYPE_TABLE_VALUE_FIELD = "VALUE";
    /// <summary>
    /// The name field in the data types table.
    /// </summary>
    public const string TYPE_TABLE_NAME_FIELD = "NAME";
    #endregion

    /// <summary>
    /// Builds the data tabel with types and names, with English as the default language.
    /// </summary>
    /// <returns>A reference to the newly created data table</returns>
    public static DataTable BuildTypeTable()
    {
      DataTable typeTable = new DataTable();
      typeTable.TableName = TABLE_NAME_TYPES;

      DataColumn cvd = typeTable.Columns.Add(TYPE_TABLE_VALUE_FIELD, typeof(string));
      // VALUE is the primary key, so each type code can appear only once.
      typeTable.PrimaryKey = new DataColumn[] { cvd };
      typeTable.Columns.Add(TYPE_TABLE_NAME_FIELD, typeof(string));

      // The VALUE codes below must match the strings tested in EncodeAsXml and LoadFromXml; a new
      // list type needs a row here and a branch in both methods.
      typeTable.Rows.Add("POSITIONS", Resources.GetString("POSITIONS"));
      typeTable.Rows.Add("SKILLS", Resources.GetString("SKILLS"));
      typeTable.Rows.Add("MUNICIPALITIES", Resources.GetString("MUNICIPALITIES"));
      typeTable.Rows.Add("CONTACT_TYPES", Resources.GetString("CONTACT_TYPES"));
      typeTable.Rows.Add("PAYMENT_RULES", Resources.GetString("PAYMENT_RULES"));
      typeTable.Rows.Add("EXPERIENCE", Resources.GetString("EXPERIENCE"));
      typeTable.Rows.Add("BUDGET_TYPES", Resources.GetString("BUDGET_TYPES"));
      typeTable.Rows.Add("COUNTRIES", Resources.GetString("COUNTRIES"));
      typeTable.Rows.Add("DEP_ROLES", Resources.GetString("DEP_ROLES"));

      return typeTable;
    }

    /// <summary>
    /// Encodes the specified simple data type, together with the contents of its table, as XML.
    /// </summary>
    /// <param name="typeTableRow"></param>
    /// <param name="xmlWriter"></param>
    public static void EncodeAsXml(DataRow typeTableRow, Positions positions, Skills skills, Municipalities municipalities,
      ContactTypes contactTypes, PaymentRules paymentRules, Experience experience, BudgetTypes budgetTypes,
      Countries countries, DepRoles depRoles, Translations translations, ref System.Xml.XmlWriter xmlWriter)
    {
      // Both casts expect string values in the row; a DBNull would throw InvalidCastException.
      string tableName = (string)typeTableRow[TYPE_TABLE_VALUE_FIELD];
      string tableNameValue = (string)typeTableRow[TYPE_TABLE_NAME_FIELD];

      xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME_TYPES));
      
      // The VALUE attribute written here is what LoadFromXml reads back to choose the target
      // table.
      xmlWriter.WriteAttributeString(TYPE_TABLE_VALUE_FIELD, tableName);
      xmlWriter.WriteAttributeString(TYPE_TABLE_NAME_FIELD, tableNameValue);
            
      if (tableName == "POSITIONS")
      {
        // Some lists are encoded with translations and some without; LoadFromXml uses the same
        // split.
        positions.EncodeAsXml(translations, ref xmlWriter);
      }
      else if (tableName == "SKILLS")
			{
        skills.EncodeAsXml(translations, ref xmlWriter);
			}
      else if (tableName == "MUNICIPALITIES")
      {
        municipalities.EncodeAsXml(ref xmlWriter);
      }
      else if (tableName == "CONTACT_TYPES")
      {
        contactTypes.EncodeAsXml(translations, ref xmlWriter);
      }
      else if (tableName == "PAYMENT_RULES")
      {
        paymentRules.EncodeAsXml(ref xmlWriter);
      }
      else if (tableName == "EXPERIENCE")
      {
        experience.EncodeAsXml(translations, ref xmlWriter);
      }
      else if (tableName == "BUDGET_TYPES")
      {
        budgetTypes.EncodeAsXml(translations, ref xmlWriter);
      }
      else if (tableName == "COUNTRIES")
      {
        countries.EncodeAsXml(translations, ref xmlWriter);
      }
      else if (tableName == "DEP_ROLES")
      {
        depRoles.EncodeAsXml(translations, ref xmlWriter);
      }
      
      // An unknown type code still writes an element holding only its two attributes and no
      // content.
      xmlWriter.WriteEndElement();
    }

    public static void LoadFromXml(System.Xml.XmlNode typeNode, ref Positions positions, ref Skills skills, ref Municipalities municipalities,
      ref ContactTypes contactTypes, ref PaymentRules paymentRules, ref Experience experience, ref BudgetTypes budgetTypes,
      ref Countries countries, ref DepRoles depRoles, ref Translations translations)
    {
      // A node without a VALUE attribute causes a NullReferenceException here.
      string typeValue = typeNode.Attributes[TYPE_TABLE_VALUE_FIELD].Value;

      // Each child node is handed to the matching table one at a time; a type code with no
      // matching branch skips every child.
      foreach (System.Xml.XmlNode childNode in typeNode.ChildNodes)
      {
        if (typeValue == "POSITIONS")
        {
          positions.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "SKILLS")
        {
          skills.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "MUNICIPALITIES")
        {
          municipalities.LoadFromXml(childNode);
        }
        else if (typeValue == "CONTACT_TYPES")
        {
          contactTypes.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "PAYMENT_RULES")
        {
          paymentRules.LoadFromXml(childNode);
        }
        else if (typeValue == "EXPERIENCE")
        {
          experience.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "BUDGET_TYPES")
        {
          budgetTypes.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "COUNTRIES")
        {
          countries.LoadFromXml(childNode, ref translations);
        }
        else if (typeValue == "DEP_ROLES")
        {
          depRoles.LoadFromXml(childNode, ref translations);
        }
      }
    }
  }

  /// <summary>
  /// Data source for which positions are linked to which shift roles.
  /// </summary>
  [System.ComponentModel.DesignerCategory("Code")]
  public class ShiftRolePositions : DataTable
  {
    #region Private constants

    /// <summary>
    /// The name of the table (within in a dataset)
    /// </summary>
    public const string TABLE_NAME = "SHIFT_ROLE_POSITIONS";
    /// <summary>
    /// The key part of the table - the shift role id
    /// </summary>
    public const string ROLE_ID_FIELD = "ROLE_ID";
    /// <summary>
    /// The key part of the table - the position id
    /// </summary>
    public const string POSITION_ID_FIELD = "POSITION_ID";
    #endregion

    /// <summary>
    /// Creates a new instance of the ShiftRolePositions class.
    /// </summary>
    public ShiftRolePositions() : base() { buildTable(); }

    #region Private methods

    /// <summary>
    /// Helper that builds the underlying DataTable
    /// </summary>
    private void buildTable()
    {
      TableName = TABLE_NAME;


      // RoleID field
      DataColumn dc = Columns.Add(ROLE_ID_FIELD, typeof(int));
      // Both columns are non-null because together they form the primary key, which allows each
      // role-position pair only once.
      dc.AllowDBNull = false;
      // PositionID field
      DataColumn dcp = Columns.Add(POSITION_ID_FIELD, typeof(int));
      dcp.AllowDBNull = false;

      // Set primary key
      PrimaryKey = new DataColumn[] { dc, dcp };
    }
    #endregion

    /// <summary>
    /// Updates shift role ids when shift roles are sent back from server.
    /// </summary>
    /// <param name="newShiftRoles"></param>
    public void UpdateShiftRoleIDs(Hashtable newShiftRoles)
    {
      // The Hashtable is passed on to DataHelper.ReplaceIDsSafely along with the ROLE_ID column.
      DataHelper.ReplaceIDsSafely(this, newShiftRoles, ROLE_ID_FIELD);
    }

    /// <summary>
    /// Gets all the rows for a shift role
    /// </summary>
    /// <param name="roleID"></param>
    /// <returns></returns>
    public DataRow[] GetShiftRolePositionRows(int roleID)
    {
      // Select also returns rows already marked as deleted is not the case: rows in the Deleted
      // state are skipped by the default filter.
      return Select(String.Format("{0} = {1}", ROLE_ID_FIELD, roleID));
    }

    #region XML methods

    /// <summary>
    /// Encodes a shift role position row as an XML element.
    /// </summary>
    /// <remarks>Does not encode the RoleID field, as this is implied by the container.</remarks>
    /// <param name="row"></param>
    /// <param name="xmlWriter"></param>
    public static void EncodeAsXml(DataRow row, ref System.Xml.XmlWriter xmlWriter)
    {
      xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

      // Only POSITION_ID is written; the role id must come from the enclosing element, and
      // LoadFromXml takes it as a parameter.
      DataHelper.WriteXmlInt(row, POSITION_ID_FIELD, ref xmlWriter);

      xmlWriter.WriteEndElement();
    }

    /// <summary>
    /// Loads shift role position record from 
    /// </summary>
    /// <param name="node"></param>
    /// <param name="positions">The positions table is cheched with this parameter to make sure that the position id is valid</param>
    /// <param name="roleID"></param>
    public void LoadFromXml(System.Xml.XmlNode node, Positions positions, int roleID)
    {
      DataRow row = NewRow();

      // RoleID
      row[ROLE_ID_FIELD] = roleID;

      DataHelper.ReadXmlInt(node, POSITION_ID_FIELD, ref row);

      // Verify that the position id is valid
      int posID = (int)row[POSITION_ID_FIELD];
      // The position is checked before the row is added, so an unknown position throws and the
      // table is left unchanged. The positions table must be keyed by position id.
      if(positions.Rows.Find(posID) == null)
      {
        throw new ApplicationException(String.Format("Missing position {0} in the database", posID));
      }

      // Commit row
      Rows.Add(row);
    }

    #endregion

    /// <summary>
    /// Deletes all rows with the specified role id
    /// </summary>
    /// <param name="roleID"></param>
    public void DeleteRoleRows(int roleID)
    {
      // The rows are fetched into an array first, and then each one is marked deleted. Newly added
      // rows are removed at once, while loaded rows stay marked until changes are accepted.
      DataRow[] rows = GetShiftRolePositionRows(roleID);
      foreach (DataRow row in rows)
      {
        row.Delete();
      }
    }
  }

  
}
