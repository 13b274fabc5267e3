namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Which type of absence period does the definition use?
	/// </summary>
	public enum AbsencePeriodType {
		/// <summary>
		/// Unknown
		/// </summary>
		Unknown = -1,
		
		/// <summary>
		/// Covering one year.
		/// </summary>
		Year = 'Y',

		/// <summary>
		/// Covering one month.
		/// </summary>
		Month = 'M'
	}
}
