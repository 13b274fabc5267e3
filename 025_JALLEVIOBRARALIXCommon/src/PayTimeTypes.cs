/*
 * Pay time kinds Fixed and Relative, stored as character codes 'F' and 'R'.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PayTimeTypes {
		Fixed = 'F',
		Relative = 'R'
	}
}
