/*
 * Absence kinds with explicit int values from 0 (Other) to 4.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum AbsenceType : int {
		Other = 0,
		Vacation = 1,
		Illness = 2,
		Watch = 3,
		Project = 4
	}
}
