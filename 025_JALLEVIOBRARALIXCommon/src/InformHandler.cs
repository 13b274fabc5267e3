/*
 * Notification signature carrying only the sender, with no event data or result.
 */
namespace JALLEVIO.BRARALIX.Common {
	public delegate void InformHandler(object sender);
}
