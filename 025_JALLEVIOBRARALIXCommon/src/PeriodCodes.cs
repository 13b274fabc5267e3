/*
 * Period codes stored as characters; the weekdays use the digits '1' to '7', and None is zero.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PeriodCodes {
		None = 0,
		WorkDay = 'D',
		Saturday = '6',
		Sunday = '7',
		Holiday = 'H',
		SpecialDay = 'S',
		Monday = '1',
		Tuesday = '2',
		Wednesday = '3',
		Thursday = '4',
		Friday = '5'
	}
}
