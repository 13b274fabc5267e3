/*
 * Groups the time issues of one employee in one department on one date and filters them against
 * issue filter settings.
 */
using System;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data {
    public class TimeIssueCell {
        public
            int EmployeeID { get; set; }

        public string EmployeeName { get; set; }
        public int DepartmentID { get; set; }
        public string DepartmentName { get; set; }
        public DateTime Date { get; set; }
        public IList<TimeIssue> Issues { get; set; }

        public TimeIssueCell(int employeeID, string employeeName,
            int departmentID, string departmentName, DateTime date, IList<TimeIssue> issues) {
            EmployeeID = employeeID;
            EmployeeName = employeeName;
            DepartmentID = departmentID;
            DepartmentName = departmentName;
            Date = date;
            Issues = issues;
        }

        /// <summary>
        /// Returns true when every issue is filtered out, including when Issues is empty, and the
        /// out list is then null. Otherwise the out list holds only the issues that passed, in
        /// their original order.
        /// </summary>
        public bool IsFilteredOut(IssueFilterSettings issueFilterOptions, out IList<TimeIssue> issues) {
            issues = null;
            foreach (TimeIssue issue in Issues) {
                if (!issue.IsFilteredOut(issueFilterOptions)) {
                    if (issues == null) {
                        issues = new List<TimeIssue>();
                    }

                    issues.Add(issue);
                }
            }

            return (issues == null);
        }
    }
}
