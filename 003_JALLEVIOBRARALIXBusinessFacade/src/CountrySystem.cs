/*
 * Passes each request straight to the CountryData instance that every CountrySystem creates for
 * itself, and returns its Countries for the given transCountry unchanged.
 */
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class CountrySystem
	{
		CountryData countryData = new CountryData();

		public Countries GetCountries(string transCountry)
		{
			return countryData.GetCountries(transCountry);
		}
	}
}
