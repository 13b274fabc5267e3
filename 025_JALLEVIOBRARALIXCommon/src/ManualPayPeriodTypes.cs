/*
 * Manual pay period kinds numbered 0 to 6, with None as -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ManualPayPeriodTypes {
		Normal = 0,
		UT = 1,
		OT = 2,
		Absence = 3,
		SHIFT = 4,
		TB = 5,
		Other = 6,
		None = -1
	}
}
