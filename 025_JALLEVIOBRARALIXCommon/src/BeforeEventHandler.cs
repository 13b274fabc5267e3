/*
 * Signature for before-event handlers, which must assign the out cancel flag.
 */
namespace JALLEVIO.BRARALIX.Common {
	public delegate void BeforeEventHandler(object sender, object eventObject, out bool cancel);
}
