/*
 * Identifies a grid position as a mutable pair of row and column numbers.
 */
namespace JALLEVIO.BRARALIX.Common
{
	public struct GridCell
	{
		private int row;
		private int col;


		public int Row
		{
			set
			{
				row = value;
			}
			get
			{
				return row;
			}
		}
		public int Col
		{
			set
			{
				col = value;
			}
			get
			{
				return col;
			}
		}


		public GridCell(int row, int col)
		{
			this.row = row;
			this.col = col;
		}
	}
}
