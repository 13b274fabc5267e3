/*
 * Salary account kinds Salary, Manual and ExtraPay numbered 0 to 2.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum SalaryAccountTypes {
		Salary = 0,
		Manual = 1,
		ExtraPay = 2
	}
}
