using System.Drawing;
using System.Windows.Forms;

namespace JALLEVIO.BRARALIX.Common.Controls.AdvancedDataGridView
{
    /// <summary>
    /// A <seealso cref="TreeGridColumn"/> represent the column of a <seealso cref="TreeGridView"/>
    /// </summary>
    public class TreeGridColumn : DataGridViewTextBoxColumn
    {
        /// <summary>
        /// Shared by reference with clones, not copied, so every clone points at the same Image.
        /// </summary>
        internal Image _defaultNodeImage;

        /// <summary>
        /// Constructor
        /// </summary>
        public TreeGridColumn()
        {
            // The grid copies this template for every new cell, so this column's cells are always
            // TreeGridCell instances.
            CellTemplate = new TreeGridCell();
        }

        /// <summary>
        /// Clones the object.
        /// </summary>
        public override object Clone()
        {
 	        // The base clone does not know about this subclass field, so it is copied here by
 	        // hand.
 	        TreeGridColumn p = (TreeGridColumn)base.Clone();
	        p._defaultNodeImage = _defaultNodeImage;
	        return p;
        }

        /// <summary>
        /// Gets or sets the default image of the nodes of the column
        /// </summary>
        public Image DefaultNodeImage
        {
            get { return _defaultNodeImage; }
            set { _defaultNodeImage = value; }
        }
    }
}
