/*
 * Setting scope: Machine is 0 and the default, and User is 1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum SettingType {
		Machine = 0,
		User = 1
	}
}
