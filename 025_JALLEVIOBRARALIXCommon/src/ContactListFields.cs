/*
 * Identifies seventeen contact list fields by consecutive integers from 0 to 16, covering names,
 * department, contact details, dates and salary data.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum ContactListFields {
		FirstName = 0,
		LastName = 1,
		Department = 2,
		Position = 3,
		Phone = 4,
		Email = 5,
		SalaryNr = 6,
		CardID = 7,
		BirthDate = 8,
		AgeNextBirthday = 9,
		Employment_Date = 10,
		Employment_EndDate = 11,
		YearsWorkedNextYear = 12,
		HourlySal = 13,
		MonthlySal = 14,
		HoursPerMonth = 15,
		SalaryType = 16
	}
}
