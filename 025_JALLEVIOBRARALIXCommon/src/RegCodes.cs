/*
 * Registration codes In, Out, BreakIn and BreakOut numbered 1 to 4; None is 0.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum RegCodes {
		None = 0,
		In = 1,
		Out = 2,
		BreakIn = 3,
		BreakOut = 4
	}
}
