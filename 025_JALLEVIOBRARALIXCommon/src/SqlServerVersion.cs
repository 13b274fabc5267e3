/*
 * Database server kinds numbered 0 to 3, the last being Other.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum SqlServerVersion {
		SQL_2005 = 0,
		SQL_2008 = 1,
		SQL_Azure = 2,
		Other = 3
	}
}
