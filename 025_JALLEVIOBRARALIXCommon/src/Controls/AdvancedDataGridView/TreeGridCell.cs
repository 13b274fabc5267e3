using System.ComponentModel;
using System.Windows.Forms;

namespace JALLEVIO.BRARALIX.Common.Controls.AdvancedDataGridView
{
    /// <summary>
    /// The cell of a <seealso cref="TreeGridColumn"/>: a text cell.
    /// </summary>
    public class TreeGridCell : DataGridViewTextBoxCell
    {
    }

    /// <summary>
    /// Data of the tree-grid events; the -ing events may be cancelled.
    /// </summary>
    public class CollapsingEventArgs : CancelEventArgs
    {
    }

    public class ExpandingEventArgs : CancelEventArgs
    {
    }

    public class CollapsedEventArgs : System.EventArgs
    {
    }

    public class ExpandedEventArgs : System.EventArgs
    {
    }
}
