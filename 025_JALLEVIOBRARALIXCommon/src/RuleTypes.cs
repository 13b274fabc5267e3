/*
 * Rule kinds numbered consecutively from 0 to 7, with MoreTime as the default.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum RuleTypes {
		MoreTime = 0,
		UT = 1,
		OT = 2,
		DAY = 3,
		WEEK = 4,
		WEEK_UT = 5,
		SHIFT = 6,
		COST_MOVE = 7
	}
}
