/*
 * Holiday relation kinds; the only member, Easter, has character code 'E'.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum HolidayRelType {
		Easter = 'E'
	}
}
