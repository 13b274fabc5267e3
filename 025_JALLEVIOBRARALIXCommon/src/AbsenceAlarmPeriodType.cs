/*
 * Alarm period units Months, Weeks and Days, stored as character codes; Unknown is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum AbsenceAlarmPeriodType {
		Unknown = -1,
		Months = 'M',
		Weeks = 'W',
		Days = 'D'
	}
}
