namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Indicates wether the alarm time relates to Start date or End date.
	/// </summary>
	public enum AbsenceAlarmFromPoint {
		Unknown = -1,
		/// <summary>
		/// Stored as the character code of the letter.
		/// </summary>
		Start = 'S',
		End = 'E'
	}
}
