/*
 * Gender values where Unknown is zero, the default for an unassigned field.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum Gender {
		Unknown = 0,
		Female = 1,
		Male = 2
	}
}
