/*
 * Salary period kinds Plan, Diff and Regs numbered 0 to 2; Unknown is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum SalaryPeriodTypeDefs {
		Unknown = -1,
		Plan = 0,
		Diff = 1,
		Regs = 2
	}
}
