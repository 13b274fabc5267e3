/*
 * Shared constants and a global icon used across the application.
 */
using System.Drawing;


namespace JALLEVIO.BRARALIX.Common
{
	public class Definitions
	{
		public const int MY_VIEW_DEP_ID = -1;
		public const string ALL_REP_TERMINAL_STRING = "*";
		public static Icon GLOBAL_ICON;
	}
}
