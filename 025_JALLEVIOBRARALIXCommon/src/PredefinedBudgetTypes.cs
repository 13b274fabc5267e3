/*
 * Built-in budget type IDs, which are positive, zero and negative; BudgetTypes.IsPredefined checks
 * membership in this set.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum PredefinedBudgetTypes {
		Turnover = 1,
		WorkCost = 2,
		Bonus = 3,
		BonusPct = -3,
		WorkCostPct = 0,
		RealSale = -1,
		WorkCostRealPct = -2
	}
}
