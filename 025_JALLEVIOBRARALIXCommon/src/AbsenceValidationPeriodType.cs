namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Which period type does the absence definition use for its validation settings?
	/// </summary>
	public enum AbsenceValidationPeriodType {
		/// <summary>
		/// Unknown
		/// </summary>
		Unknown = -1,
		
		/// <summary>
		/// Use months.
		/// </summary>
		Months = 'M',

		/// <summary>
		/// Use days.
		/// </summary>
		Days = 'D'
	}
}
