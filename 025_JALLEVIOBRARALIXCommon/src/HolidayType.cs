/*
 * Holiday kinds stored as character codes; no member has the value zero.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum HolidayType {
		Fixed = 'F',
		Period = 'P',
		Relative = 'R'
	}
}
