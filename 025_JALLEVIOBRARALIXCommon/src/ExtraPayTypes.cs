/*
 * Extra pay kinds numbered 0 to 3; None is -1, though it is declared last.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ExtraPayTypes {
		VacationPay = 0,
		SocialSecurity = 1,
		InsurancePay = 2,
		Other = 3,
		None = -1
	}
}
