/*
 * Numbers nineteen export file fields from 0 to 18, covering department, account, period, hours,
 * sums and employee details, with Unknown as -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ExportFileDetailFields {
		Unknown = -1,
		DEP_ID = 0,
		DEP_NAME = 1,
		ACCOUNT_ID = 2,
		EXPORT_ACCOUNT_ID = 3,
		ACCOUNT_DESC = 4,
		PERIOD = 5,
		DATE = 6,
		HOURS = 7,
		HOURLY_SATS = 8,
		SUM = 9,
		HOURS_TOTAL = 10,
		SUM_TOTAL = 11,
		EMPLOYEE_ID = 12,
		EMPLOYEE_SALARY_NR = 13,
		EMPLOYEE_NAME = 14,
		EMPLOYEE_ADDRESS = 15,
		EMPLOYEE_POST_NR = 16,
		EMPLOYEE_CITY = 17,
		EMPLOYEE_BANK_ACCOUNT_NR = 18
	}
}
