/*
 * Pay period kinds numbered 0 to 11; None is -1 and is declared between Extra and ProjectsHour.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PayPeriodTypes {
		Normal = 0,
		MoreTime = 1,
		UT = 2,
		OT = 3,
		Absence = 4,
		SHIFT = 5,
		Bonus = 6,
		ShiftRole = 7,
		Manual = 8,
		Extra = 9,
		None = -1,
		ProjectsHour = 10,
		SemesterKvarFinnsSparad = 11
	}
}
