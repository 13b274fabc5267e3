/*
 * Validation rule kinds WEEK_MAX through WEEK_REST_MIN, numbered 0 to 5.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ValidRuleTypes {
		WEEK_MAX = 0,
		DAY_MAX = 1,
		BREAK_MIN = 2,
		BREAK_MAX = 3,
		DAY_REST_MIN = 4,
		WEEK_REST_MIN = 5
	}
}
