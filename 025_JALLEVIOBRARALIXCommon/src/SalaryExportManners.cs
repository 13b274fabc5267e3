/*
 * Salary export modes FullTime, OnlyDifferences and Nothing numbered 0 to 2.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum SalaryExportManners {
		FullTime = 0,
		OnlyDifferences = 1,
		Nothing = 2
	}
}
