/*
 * Children's special conditions: None is zero, and Chronic_Illness is the character code 'C'.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ChildrenSpecialConditions {
		None = 0,
		Chronic_Illness = 'C'
	}
}
