/*
 * Signature for ready-to-read handlers, which must assign the out cancel flag.
 */
namespace JALLEVIO.BRARALIX.Common {
	public delegate void ReadyToReadHandler(object sender, out bool cancel);
}
