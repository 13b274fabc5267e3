/*
 * Terminal kinds stored as the digit character codes '3', '4' and '9'.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum TerminalTypes {
		CRegTerminal = '3',
		WebTerminal = '4',
		CMS = '9'
	}
}
