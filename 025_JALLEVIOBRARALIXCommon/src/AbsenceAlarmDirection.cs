namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Which direction will the alarm take (before or after the 
	/// start or end of the absence)?
	/// </summary>
	public enum AbsenceAlarmDirection {
		Unknown = -1,
		/// <summary>
		/// Values are character codes so they can be stored as one character.
		/// </summary>
		Before = 'B',
		After = 'A'
	}
}
