using System;
using System.Collections.Generic;
using System.Text;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
  /// <summary>
  /// Defines the variables that are used to change parameters in the GUI for the contact list report.
  /// </summary>
  public class ContactListReportUIParams
  {
    #region Public constants

    /// <summary>
    /// The max number of available fields to select from
    /// </summary>
    public static int MaxFields = 9;
    #endregion

    /// <summary>
    /// Creates a new instance of the ContactListReportUIParams class.
    /// </summary>
    /// <param name="loadValues"> If true, default values are loaded by calling the LoadDefaultValues() method, 
    /// and then the last saved values (see SaveCurrentValues()) are loaded, overwriting what was previously loaded.</param>
    public ContactListReportUIParams(bool loadValues)
    {
      // When loadValues is false, every list field stays null, and any of the GetXxx methods
      // throws until the lists are set.
      if (loadValues)
      {
        LoadDefaultValues();
        // The saved values are loaded after the defaults, because LoadSavedValues falls back to
        // the current field values for any setting that is not stored.
        LoadSavedValues();
      }
    }

    #region Private declares

    // The fields that are selected, in order. Owing to lack of support for
    // enums in XML serialization, strings are used, but could contain any ContactListField values.
    private IList<string> selectedFields;
    // All available fields, by default sorted in the correct order
    private IList<string> allFieldsInSortedOrder;
    // Fields that are selected to be sorted on, should be a subset of the selected fields
    private IList<string> selectedSortFields;
    // All available fields, sorted in the correct sort order - i.e. the order in which
    // the fields are sorted on. For this to make sense the fields should be specified in 
    // selectedSortFields
    private IList<string> sortFieldsInSortedOrder;
    // Fields to be sorted descending
    private IList<string> sortDescendingFields;

    // True if the contacts are to be grouped on department
    private bool groupOnDepartment;
    // True if also former employees are to be shown
    private bool showFormerEmployees;
    #endregion

    #region Public properties

    /// <summary>
    /// Gets or sets the fields that are selected for the report, in order. Owing to lack of support for
    /// enums in XML serialization, strings are used, but could contain any ContactListField values.
    /// </summary>
    public IList<string> SelectedFields
    {
      get { return selectedFields; }
      set { selectedFields = value; }
    }

    /// <summary>
    /// Gets the selected fields as a HashTable, for quick retrieval. 
    /// Does not contain values, only the keys in the hashtable.
    /// </summary>
    public Hashtable GetSelectedFieldsAsTable()
    {
      Hashtable table = new Hashtable();
      // Duplicate field names are added only once; the table is used only for fast membership
      // checks.
      foreach (string f in selectedFields)
      {
        if(!table.ContainsKey(f))
        {
          table.Add(f, null);
        }
      }
      return table;
    }

    /// <summary>
    /// Gets or sets all available fields, sorted in the default sort order.
    /// </summary>
    /// <remarks>I.e. this could differ from the fields that are selected,
    /// given that the user has changed the order of the fields.</remarks>
    public IList<string> AllFieldsInSortedOrder
    {
      get { return allFieldsInSortedOrder; }
      set { allFieldsInSortedOrder = value; }
    }

    /// <summary>
    /// Gets or sets the fields that are selected to be sorted on, 
    /// and the order among them they are to be sorted. Should 
    /// always be a subset of the SelectedFields property.
    /// </summary>
    public IList<string> SelectedSortFields
    {
      get { return selectedSortFields; }
      set { selectedSortFields = value; }
    }

    /// <summary>
    /// Gets the selected sort fields as a HashTable, for quick retrieval. 
    /// Does not contain values, only the keys in the hashtable.
    /// </summary>
    public Hashtable GetSelectedSortFieldsAsTable()
    {
      Hashtable table = new Hashtable();
      foreach (string f in selectedSortFields)
      {
        if(!table.ContainsKey(f))
        {
          table.Add(f, null);
        }
      }
      return table;
    }

    /// <summary>
    /// Gets a list of all the fields that are selected, either to be shown or sorted on, 
    /// in the order the fields are specified.
    /// </summary>
    public IList<string> GetAllSelectedFields()
    {
      IList<string> allFields = new List<string>();
      Hashtable fieldTable = GetSelectedFieldsAsTable();
      // Selected fields come first and keep their duplicates; sort-only fields are then added in
      // their own order. A sort field that appears twice but is not selected is added twice.
      foreach (string f in selectedFields)
      {
        allFields.Add(f);
      }
      foreach (string f in selectedSortFields)
      {
        if (!fieldTable.ContainsKey(f))
        {
          allFields.Add(f);
        }
      }
      return allFields;
    }

    /// <summary>
    /// Returns all available fields in a list, where the selected
    /// fields come first, in the selectd order, and the other fields
    /// afterwards in the specified order (which might not be the default order).
    /// </summary>
    public IList<string> GetAllFieldsSelectedFirst()
    {
      IList<string> fields = new List<string>();
      Hashtable fieldTable = GetSelectedFieldsAsTable();
      
      foreach (string f in selectedFields)
      {
        fields.Add(f);
      }
      // The unselected fields follow in the order of allFieldsInSortedOrder, which by default
      // holds all ContactListFields names.
      foreach (string f in allFieldsInSortedOrder)
      {
        if (!fieldTable.ContainsKey(f))
        {
          fields.Add(f);
        }
      }
      return fields;
    }

    /// <summary>
    /// Gets or sets all the fields, sorted in the order that
    /// is specified for sorting the report.
    /// </summary>
    public IList<string> SortFieldsInSortedOrder
    {
      get { return sortFieldsInSortedOrder; }
      set { sortFieldsInSortedOrder = value; }
    }

    /// <summary>
    /// Gets or sets the fields that are specified for descending
    /// order when sorting the report.
    /// </summary>
    public IList<string> SortDescendingFields
    {
      get { return sortDescendingFields; }
      set { sortDescendingFields = value; }
    }

    /// <summary>
    /// Gets the fields that are to be sorted descending as a hashtable, 
    /// for quick retrieval. Does not contain values, only the keys in the hashtable.
    /// </summary>
    public Hashtable GetSortDescendingFieldsAsTable()
    {
      Hashtable table = new Hashtable();
      foreach (string f in sortDescendingFields)
      {
        if(!table.ContainsKey(f))
        {
          table.Add(f, null);
        }
      }
      return table;
    }

    /// <summary>
    /// Gets or sets whether or not the contacts are to grouped on 
    /// the employee departments.
    /// </summary>
    public bool GroupOnDepartment
    {
      get { return groupOnDepartment; }
      set { groupOnDepartment = value; }
    }

    /// <summary>
    /// Gets or sets wether or not to also include former employees, i.e.
    /// employees who no longer work for the organization.
    /// </summary>
    public bool ShowFormerEmployees
    {
      get { return showFormerEmployees; }
      set { showFormerEmployees = value; }
    }
    #endregion

   
	#region Load / save / default methods

    /// <summary>
    /// Loads default values for report fields.
    /// </summary>
    public void LoadDefaultValues()
    {
      // By default, selected fields are as follows, sorted in the order below:
      selectedFields = new List<string>(new string[]{ ContactListFields.FirstName.ToString(), ContactListFields.LastName.ToString(), ContactListFields.Department.ToString(),
        ContactListFields.Position.ToString(), ContactListFields.Phone.ToString(), ContactListFields.Email.ToString() });

      // All fields, by default sorted in the specified order
      allFieldsInSortedOrder = new List<string>(Enum.GetNames(typeof(ContactListFields)));

      // Selected fields for sorting are as follows:
      selectedSortFields = new List<string>(new string[] { ContactListFields.FirstName.ToString(), ContactListFields.LastName.ToString() });

      // Default sort order - no sort
      sortFieldsInSortedOrder = new List<string>();
      sortDescendingFields = new List<string>();

      // Default to no grouping
      groupOnDepartment = false;

      // Default to not showing former employees
      showFormerEmployees = false;
    }

    /// <summary>
    /// Tries to load UI params from the settings repository.
    /// Only loads information if available in registry settings store. Otherwise the
    /// default values are used.
    /// </summary>
    public void LoadSavedValues()
    {
      object o;

      // Selected fields
      selectedFields = RegSettings.User.SettingExists("ContactListRep", "SelectedFields", out o) ? CommonFunctions.ParseCommaSepList((string)o) : selectedFields;
      allFieldsInSortedOrder = RegSettings.User.SettingExists("ContactListRep", "AllFieldsInSortedOrder", out o) ? CommonFunctions.ParseCommaSepList((string)o) : allFieldsInSortedOrder; 

      // Selected fields for sorting
      selectedSortFields = RegSettings.User.SettingExists("ContactListRep", "SelectedSortFields", out o) ? CommonFunctions.ParseCommaSepList((string)o) : selectedSortFields;

      // Sort order
      sortFieldsInSortedOrder = RegSettings.User.SettingExists("ContactListRep", "SortFieldsInSortedOrder", out o) ? CommonFunctions.ParseCommaSepList((string)o) : sortFieldsInSortedOrder;
      sortDescendingFields = RegSettings.User.SettingExists("ContactListRep", "SortDescendingFields", out o) ? CommonFunctions.ParseCommaSepList((string)o) : sortDescendingFields;

      // Grouping
      groupOnDepartment = Boolean.Parse((string)RegSettings.User.LoadSetting("ContactListRep", "GroupOnDepartment", groupOnDepartment.ToString()));

      // Former employees
      showFormerEmployees = Boolean.Parse((string)RegSettings.User.LoadSetting("ContactListRep", "ShowFormerEmployees", showFormerEmployees.ToString()));
    }

    /// <summary>
    /// Tries to save the current values to the settings repository.
    /// </summary>
    public void SaveCurrentValues()
    {
      // Selected fields
      RegSettings.User.SaveSetting("ContactListRep", "SelectedFields", CommonFunctions.BuildCommaSepList(selectedFields));
      // Each list is saved as comma-separated text, so a field name that contains a comma would
      // not read back as the same list.
      RegSettings.User.SaveSetting("ContactListRep", "AllFieldsInSortedOrder", CommonFunctions.BuildCommaSepList(allFieldsInSortedOrder));
      
      // Selected sort fields
      RegSettings.User.SaveSetting("ContactListRep", "SelectedSortFields", CommonFunctions.BuildCommaSepList(selectedSortFields));

      // Fields sorted with checkbox (not everybody will be sorted ascending / descending)
      RegSettings.User.SaveSetting("ContactListRep", "SortFieldsInSortedOrder", CommonFunctions.BuildCommaSepList(sortFieldsInSortedOrder));
      RegSettings.User.SaveSetting("ContactListRep", "SortDescendingFields", CommonFunctions.BuildCommaSepList(sortDescendingFields));

      // Group on department
      RegSettings.User.SaveSetting("ContactListRep", "GroupOnDepartment", groupOnDepartment.ToString());

      // Former employees
      RegSettings.User.SaveSetting("ContactListRep", "ShowFormerEmployees", showFormerEmployees.ToString());
    }
    #endregion

	#region Methods

    /// <summary>
    /// Checks if the specified field collection includes one or more
    /// contact field, i.e. phone or email.
    /// </summary>
    /// <param name="fields"></param>
    /// <returns></returns>
    public static bool IncludesContactField(IList<string> fields)
    {
      bool includesContactField = false;
      foreach (string s in fields)
      {
        // The loop does not stop at the first match; the result is the same, only all entries are
        // checked.
        if (s == ContactListFields.Email.ToString() || s == ContactListFields.Phone.ToString())
        {
          includesContactField = true;
        }
      }
      return includesContactField;
    }

    /// <summary>
    /// Checks if the specifief field includes one or more salary field.
    /// </summary>
    /// <param name="fields"></param>
    /// <returns></returns>
    public static bool IncludesSalaryField(IList<string> fields)
    {
      bool includesSalaryField = false;
      foreach (string s in fields)
      {
        if (s == ContactListFields.HourlySal.ToString() || s == ContactListFields.MonthlySal.ToString() || 
          s == ContactListFields.HoursPerMonth.ToString() || s == ContactListFields.SalaryType.ToString())
        {
          includesSalaryField = true;
        }
      }
      return includesSalaryField;
    }

    /// <summary>
    /// Gets the sort string to be used by the RDLC report
    /// </summary>
    /// <returns></returns>
    public string GetSortString()
    {
      Hashtable selectedSortFields = GetSelectedSortFieldsAsTable();
      Hashtable descFields = GetSortDescendingFieldsAsTable();

      // Returns null, not an empty string, when no sort fields are selected.
      if (selectedSortFields.Count > 0)
      {
        StringBuilder sb = new StringBuilder();
        Hashtable sortedFields = new Hashtable();

        // First take all the fields from sortFieldsInSortedOrder
        foreach (string f in sortFieldsInSortedOrder)
        {
          // Names that are not ContactListFields members, or that repeat, are skipped. A field
          // that is listed but not selected for sorting is still marked as handled, so it is left
          // out of the second pass as well.
          if (Enum.IsDefined(typeof(ContactListFields), f) &&
            !sortedFields.ContainsKey(f))
          {
            if (selectedSortFields.ContainsKey(f))
            {
              if (sb.Length > 0)
              {
                sb.Append(",");
              }
              sb.Append(f);
              if (descFields.ContainsKey(f))
              {
                sb.Append(" DESC");
              }
            }
            sortedFields.Add(f, null);
          }
        }
        
        // Now take the remaining fields in selectedSortFields
        foreach (string f in Enum.GetNames(typeof(ContactListFields)))
        {
          if(!sortedFields.ContainsKey(f) && selectedSortFields.ContainsKey(f))
          {
            if (sb.Length > 0)
            {
              sb.Append(",");
            }
            sb.Append(f);
            if (descFields.ContainsKey(f))
            {
              sb.Append(" DESC");
            }
          }
        }
        return sb.ToString();
      }
      else
      {
        return null;
      }
    }

    /// <summary>
    /// Gets the widths of the selected columns as an array, commensurate to the selected fields table.
    /// Each value as a string that can include "cm" (the only accepted measurement parameter).
    /// </summary>
    /// <returns></returns>
    public string[] GetSelectedFieldColumnWidths()
    {
      // The array lines up index by index with selectedFields, duplicates included.
      string[] colWidths = new string[selectedFields.Count];
      int i = 0;
      ContactListFields field;
      foreach (string f in selectedFields)
      {
        // Enum.Parse throws ArgumentException for a name that is not a ContactListFields member,
        // for example one taken from altered saved settings.
        field = (ContactListFields)Enum.Parse(typeof(ContactListFields), f);
        colWidths[i++] = getFieldColumnWidth(field);
      }
      return colWidths;
    }

    /// <summary>
    /// Gets the column width for the specified field (as defined by the RDLC form).
    /// The value includes "cm" (the only accepted measurement parameter).
    /// </summary>
    /// <param name="contactListField"></param>
    /// <returns></returns>
    private string getFieldColumnWidth(ContactListFields contactListField)
    {
      switch (contactListField)
      {
        case ContactListFields.FirstName:
          return "2.5cm";
        case ContactListFields.LastName:
          return "3cm";
        case ContactListFields.SalaryNr:
          return "2cm";
        case ContactListFields.CardID:
          return "2cm";
        case ContactListFields.Employment_Date:
          return "2.4cm";
        case ContactListFields.Employment_EndDate:
          return "2.4cm";
        case ContactListFields.AgeNextBirthday:
          return "3.8cm";
        case ContactListFields.YearsWorkedNextYear:
          return "3.8cm";
        case ContactListFields.BirthDate:
          return "2.4cm";
        case ContactListFields.Department:
          return "3.5cm";
        case ContactListFields.Position:
          return "3.2cm";
        case ContactListFields.Phone:
          return "3.4cm";
        case ContactListFields.Email:
          return "5cm";
        case ContactListFields.SalaryType:
          return "5cm";
        // Fields without their own case fall back to 2cm.
        default:
          return "2cm";
      }
    }
    #endregion

  }
}
