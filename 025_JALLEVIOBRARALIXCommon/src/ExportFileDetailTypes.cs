/*
 * Export detail kinds CONST (0) and FIELD (1), with Unknown as -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ExportFileDetailTypes {
		Unknown = -1,
		CONST = 0,
		FIELD = 1
	}
}
