/*
 * Issue categories numbered 0 to 7, with Other as -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum IssueType {
		Other = -1,
		WrongData = 0,
		NoData = 1,
		Time = 2,
		Break = 3,
		Arrival = 4,
		Departure = 5,
		FlexTime = 6,
		Obsolete = 7
	}
}
