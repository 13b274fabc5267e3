/*
 * Cell value kinds PLANNED, REGISTERED, MANUAL and AUTO numbered 0 to 3.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum RegPlanCellValueTypes {
		PLANNED = 0,
		REGISTERED = 1,
		MANUAL = 2,
		AUTO = 3
	}
}
