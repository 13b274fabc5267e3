/*
 * Translation categories numbered 0 to 6; BudgetTypes uses BUDGET and ContactTypes uses CONTACT.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum TranslationTypes {
		POSITION = 0,
		COUNTRY = 1,
		SKILL = 2,
		CONTACT = 3,
		EXPERIENCE = 4,
		BUDGET = 5,
		DEP_ROLE = 6
	}
}
