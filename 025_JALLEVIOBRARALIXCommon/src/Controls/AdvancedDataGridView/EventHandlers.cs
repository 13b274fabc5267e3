/*
 * Declares four handler signatures for a grid's collapsing, collapsed, expanding and expanded
 * events, each taking a sender and its own event-args type.
 */
namespace JALLEVIO.BRARALIX.Common.Controls.AdvancedDataGridView {
	public delegate void CollapsedEventHandler(object sender, CollapsedEventArgs e);
	public delegate void CollapsingEventHandler(object sender, CollapsingEventArgs e);
	public delegate void ExpandedEventHandler(object sender, ExpandedEventArgs e);
	public delegate void ExpandingEventHandler(object sender, ExpandingEventArgs e);
}
