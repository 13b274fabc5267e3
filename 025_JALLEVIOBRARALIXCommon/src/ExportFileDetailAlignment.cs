/*
 * Export field alignment: Right is 0, Left is 1, and Unknown is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ExportFileDetailAlignment {
		Unknown = -1,
		Right = 0,
		Left = 1
	}
}
