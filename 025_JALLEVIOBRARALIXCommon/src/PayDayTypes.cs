/*
 * Pay day kinds stored as character codes, with digit characters for weekend days.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PayDayTypes {
		WorkDay = 'D',
		Saturday = '6',
		Sunday = '7',
		Holiday = 'H'
	}
}
