/*
 * Holiday pay modes numbered 0 to 2, with All as the default.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum HolidayPayModes {
		All = 0,
		NormalOnly = 1,
		ExtraSum = 2
	}
}
