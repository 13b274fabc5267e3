/*
 * Holds the options of an absence summary report and stores them per user through RegSettings.User
 * under the "AbsenceSumRep" section. The constructor with true first fills defaults and then
 * overlays saved values. The order matters because each saved value is read with the field's
 * current value as its fallback. Without the defaults first, a missing setting would fall back to
 * false, DateTime.MinValue or null. SaveCurrentValues writes six of the seven properties back;
 * SelectedDepartment lives only in memory.
 */
using System;

namespace JALLEVIO.BRARALIX.Common.Data
{
    public class AbsenceSumReportUIParams
    {
        bool showAllDepartments;
        public bool ShowAllDepartments
        {
            get { return showAllDepartments; }
            set { showAllDepartments = value; }
        }
        DepartmentRecord selectedDepartment;
        public DepartmentRecord SelectedDepartment
        {
            get { return selectedDepartment; }
            set { selectedDepartment = value; }
        }
        bool wholeYearAbsence;
        public bool WholeYearAbsence
        {
            get { return wholeYearAbsence; }
            set { wholeYearAbsence = value; }
        }
        bool thisYearAbsence;
        public bool ThisYearAbsence
        {
            get { return thisYearAbsence; }
            set { thisYearAbsence = value; }
        }
        DateTime absenceFromDate;
        public DateTime AbsenceFromDate
        {
            get { return absenceFromDate; }
            set { absenceFromDate = value; }
        }
        DateTime absenceToDate;
        public DateTime AbsenceToDate
        {
            get { return absenceToDate; }
            set { absenceToDate = value; }
        }
        string logoPath;
        public string LogoPath
        {
            get { return logoPath; }
            set { logoPath = value; }
        }
        /// <summary>
        /// With false nothing is loaded: the bools stay false, both dates stay DateTime.MinValue
        /// and LogoPath stays null until the caller sets them or calls the load methods.
        /// </summary>
        public AbsenceSumReportUIParams(bool loadValues)
        {
            if (loadValues)
            {
                LoadDefaultValues();
                LoadSavedValues();
            }
        }
        public void LoadDefaultValues()
        {
            showAllDepartments = true;
            wholeYearAbsence = false;
            thisYearAbsence = true;
            // The default range runs from the first of January of the current year up to today.
            absenceFromDate = new DateTime(DateTime.Today.Year, 1, 1);
            absenceToDate = DateTime.Today;
            logoPath = string.Empty;
        }
        /// <summary>
        /// bool.Parse and DateTime.Parse throw on a stored string they cannot parse, so a damaged
        /// setting makes loading fail rather than fall back to the default.
        /// </summary>
        public void LoadSavedValues()
        {
            showAllDepartments = bool.Parse((string)(RegSettings.User.LoadSetting("AbsenceSumRep", "ShowAllDepartments", showAllDepartments.ToString())));
            wholeYearAbsence = bool.Parse((string)RegSettings.User.LoadSetting("AbsenceSumRep", "WholeYearAbsence", wholeYearAbsence.ToString()));
            thisYearAbsence = bool.Parse((string)RegSettings.User.LoadSetting("AbsenceSumRep", "ThisYearAbsence", thisYearAbsence.ToString()));
            absenceFromDate = DateTime.Parse((string)(RegSettings.User.LoadSetting("AbsenceSumRep", "AbsenceFromDate", absenceFromDate.ToString("yyyy-MM-dd"))));
            absenceToDate = DateTime.Parse((string)(RegSettings.User.LoadSetting("AbsenceSumRep", "AbsenceToDate", absenceToDate.ToString("yyyy-MM-dd"))));
            logoPath = (string)RegSettings.User.LoadSetting("AbsenceSumRep", "LogoPath", logoPath);
        }
        /// <summary>
        /// The section and key names must stay identical to those in LoadSavedValues, otherwise
        /// saved values are never read back.
        /// </summary>
        public void SaveCurrentValues()
        {
            RegSettings.User.SaveSetting("AbsenceSumRep", "ShowAllDepartments", showAllDepartments.ToString());
            RegSettings.User.SaveSetting("AbsenceSumRep", "WholeYearAbsence", wholeYearAbsence.ToString());
            RegSettings.User.SaveSetting("AbsenceSumRep", "ThisYearAbsence", thisYearAbsence.ToString());
            RegSettings.User.SaveSetting("AbsenceSumRep", "AbsenceFromDate", absenceFromDate.ToString("yyyy-MM-dd"));
            RegSettings.User.SaveSetting("AbsenceSumRep", "AbsenceToDate", absenceToDate.ToString());
            RegSettings.User.SaveSetting("AbsenceSumRep", "LogoPath", logoPath);
        }
    }
}
