/*
 * Department kinds stored as character codes 'C', 'D' and 'V'; Unknown is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum DepType {
		Unknown = -1,
		Company = 'C',
		Department = 'D',
		Virtual = 'V'
	}
}
