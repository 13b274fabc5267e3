/*
 * Comparison operators whose values are the characters '<', '>' and '='.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum MatOperators {
		Less = '<',
		Greater = '>',
		Equals = '='
	}
}
