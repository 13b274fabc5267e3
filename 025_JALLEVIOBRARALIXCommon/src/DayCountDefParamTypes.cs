/*
 * Day count definition parameter kinds numbered from zero, with Unknown as -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum DayCountDefParamTypes {
		Unknown = -1,
		AGE = 0,
		EXP = 1,
		CHILD = 2,
		CHILD_ILL = 3
	}
}
