/*
 * Lock kinds: LockAll is 0 and the default, and LockPlan is 1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum LockTypes {
		LockAll = 0,
		LockPlan = 1
	}
}
