/*
 * Flex rule options None, OT and Both numbered 0 to 2; Undefined is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum FlexRuleAddToTBValues {
		Undefined = -1,
		None = 0,
		OT = 1,
		Both = 2
	}
}
