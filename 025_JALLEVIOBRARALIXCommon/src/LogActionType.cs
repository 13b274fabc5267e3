/*
 * Logged action kinds numbered 1 to 8; no member has the value zero.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum LogActionType {
		Updated = 1,
		Deleted = 2,
		Added = 3,
		Changed = 4,
		Exported = 5,
		Unlocked = 6,
		Imported = 7,
		Send = 8
	}
}
