namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Which type of start period does an absence definition use?
	/// </summary>
	public enum AbsencePeriodStartType {
		/// <summary>
		/// Unknown
		/// </summary>
		Unknown = -1,

		/// <summary>
		/// From and to a certain date.
		/// </summary>
		Fixed = 'F',

		/// <summary>
		/// Certain years from employee's start date.
		/// </summary>
		Relative = 'R',

		/// <summary>
		/// In effect until end of employment/absence.
		/// </summary>
		Employment = 'E'
	}
}
