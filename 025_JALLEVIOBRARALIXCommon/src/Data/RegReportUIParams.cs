/*
 * Keeps the report options: department scope, registration-date scope, the from-date with its
 * employment-date flag, and a logo path. They are persisted as user settings under the RegRep
 * section. Loading runs LoadDefaultValues and then LoadSavedValues, and SaveCurrentValues writes
 * the same five keys back as strings.
 */
using System;

namespace JALLEVIO.BRARALIX.Common.Data
{
    public class RegReportUIParams
    {
        // Constructor
        public RegReportUIParams(bool loadValues)
        {
            // With false, the fields keep their type defaults (false, DateTime.MinValue, null)
            // until a load method is called.
            if (loadValues)
            {
                // Defaults must come first, because each LoadSetting call in LoadSavedValues is
                // passed the current field value as its third argument.
                LoadDefaultValues();
                LoadSavedValues();
            }
        }

        bool showAllDepartments;
        public bool ShowAllDepartments 
        { 
            get
            {
                return showAllDepartments;
            }
            set
            {
                showAllDepartments = value;
            }
        }

        DepartmentRecord selectedDepartment;
        public DepartmentRecord SelectedDepartment
        {
            get
            {
                return selectedDepartment;
            }
            set
            {
                selectedDepartment = value;
            }
        }

        bool showAllRegistrationDates;
        public bool ShowAllRegistrationDates 
        { 
            get
            {
                return showAllRegistrationDates;
            }
            set
            {
                showAllRegistrationDates = value;
            }
        }

        DateTime tbFromDate;
        public DateTime TBFromDate 
        { 
            get
            {
                return tbFromDate;
            }
            set
            {
                tbFromDate = value;
            }
        }

        bool tbFromEmploymentDate;
        public bool TBFromEmploymentDate 
        { 
            get
            {
                return tbFromEmploymentDate;
            }
            set
            {
                tbFromEmploymentDate = value;
            }
        }

        string logoPath;
        public string LogoPath
        {
            get
            {
                return logoPath;
            }
            set
            {
                logoPath = value;
            }
        }

        public void LoadDefaultValues()
        {
            showAllDepartments = true;
            showAllRegistrationDates = true;
            tbFromDate = DateTime.Today;
            tbFromEmploymentDate = true;
            logoPath = string.Empty;
        }

        public void LoadSavedValues()
        {
            showAllDepartments = bool.Parse((string)RegSettings.User.LoadSetting("RegRep", "ShowAllDepartments", showAllDepartments.ToString()));
            showAllRegistrationDates = bool.Parse((string)RegSettings.User.LoadSetting("RegRep", "ShowAllRegistrationDates", showAllRegistrationDates.ToString()));
            // The date is kept as yyyy-MM-dd text, the format SaveCurrentValues writes, and .Date
            // then drops any time of day.
            tbFromDate = DateTime.Parse((string)RegSettings.User.LoadSetting("RegRep", "TBFromDate", tbFromDate.ToString("yyyy-MM-dd")));
            tbFromDate = tbFromDate.Date;
            // A stored minimum date means there is no specific from-date: the date is reset to
            // today and the employment-date flag is preset to true. Any other date presets the
            // flag to false.
            if (tbFromDate == DateTime.MinValue)
            {
                tbFromEmploymentDate = true;
                tbFromDate = DateTime.Today;
            }
            else
            {
                tbFromEmploymentDate = false;
            }
            // A saved TBFromEmploymentDate replaces the flag derived just above; the derived value
            // is only what is passed as the third argument.
            tbFromEmploymentDate = bool.Parse((string)RegSettings.User.LoadSetting("RegRep", "TBFromEmploymentDate", tbFromEmploymentDate.ToString()));
            logoPath = (string)RegSettings.User.LoadSetting("RegRep", "LogoPath", logoPath);
        }

        public void SaveCurrentValues()
        {
            // bool.ToString writes True or False, which bool.Parse in LoadSavedValues reads back.
            RegSettings.User.SaveSetting("RegRep", "ShowAllDepartments", showAllDepartments.ToString());
            RegSettings.User.SaveSetting("RegRep", "ShowAllRegistrationDates", showAllRegistrationDates.ToString());
            RegSettings.User.SaveSetting("RegRep", "TBFromDate", tbFromDate.ToString("yyyy-MM-dd"));
            RegSettings.User.SaveSetting("RegRep", "TBFromEmploymentDate", tbFromEmploymentDate.ToString());
            RegSettings.User.SaveSetting("RegRep", "LogoPath", logoPath);
        }
    }
}
