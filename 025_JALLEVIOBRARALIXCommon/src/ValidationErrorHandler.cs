/*
 * Signature for handlers that receive a sender and an error message string.
 */
namespace JALLEVIO.BRARALIX.Common {
	public delegate void ValidationErrorHandler(object sender, string errorMessage);
}
