/*
 * Payment definition parameter kinds; no member has the value 1, and Unknown is -1.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PaymentDefParamTypes {
		Unknown = -1,
		AGE = 0,
		REGION = 2,
		DEP_REGION = 3
	}
}
