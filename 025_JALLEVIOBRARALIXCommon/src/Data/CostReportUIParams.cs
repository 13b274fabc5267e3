/*
 * Holds the cost report's screen choices and moves three of them to and from per-user settings
 * under the "CostRep" group: the show-all flag, the logo path and the group-by text. Constructing
 * with true sets defaults and then overwrites them with stored values. SaveCurrentValues writes
 * the same three names back. SelectedDepartment is never loaded or saved here.
 */
namespace JALLEVIO.BRARALIX.Common.Data
{
    public class CostReportUIParams
    {
        private bool showAllDepartments;
        private DepartmentRecord selectedDepartment;
        private string logoPath;
        private string groupBy;   

        /// <summary>
        /// Constructor
        /// </summary>
        public CostReportUIParams(bool loadValues)
        {
            // With false, no setting is read, so ShowAllDepartments stays false and LogoPath and
            // GroupBy stay null, not the true and empty values that LoadDefaultValues sets.
            if (loadValues)
            {
                LoadDefaultValues();
                // Must run after LoadDefaultValues, because LoadSavedValues passes the current
                // field values as the third argument of each lookup.
                LoadSavedValues();
            }            
        }

        public bool ShowAllDepartments
        {
            get { return showAllDepartments; }
            set { showAllDepartments = value; }
        }      

        public DepartmentRecord SelectedDepartment
        {
            get { return selectedDepartment; }
            set { selectedDepartment = value; }
        }

        public string LogoPath
        {
            get { return logoPath; }
            set { logoPath = value; }
        }

        public string GroupBy
        {
            get { return groupBy; }
            set { groupBy = value; }
        }   

        public void LoadDefaultValues()
        {
            showAllDepartments = true;                                    
            logoPath = string.Empty;
            groupBy = string.Empty;
        }

        public void LoadSavedValues()
        {
            // The stored text is the bool.ToString form ("True" or "False") written by
            // SaveCurrentValues, which bool.Parse accepts; any other text makes it throw
            // FormatException.
            showAllDepartments = bool.Parse((string) RegSettings.User.LoadSetting("CostRep", "ShowAllDepartments", showAllDepartments.ToString()));
            logoPath = (string) RegSettings.User.LoadSetting("CostRep", "LogoPath", logoPath);
            groupBy = (string)RegSettings.User.LoadSetting("CostRep", "GroupBy", groupBy);
        }

        public void SaveCurrentValues()
        {
            RegSettings.User.SaveSetting("CostRep", "ShowAllDepartments", showAllDepartments.ToString());                                    
            RegSettings.User.SaveSetting("CostRep", "LogoPath", logoPath);
            RegSettings.User.SaveSetting("CostRep", "GroupBy", groupBy);
        }
    }        
}
