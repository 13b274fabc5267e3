/*
 * Passes contact and contact-type requests through to the data-access classes. The integer-ID
 * lookup also stamps the employee ID onto the returned contacts. Updating contact types gathers
 * the changed rows, saves them in the caller's transaction, updates translation value IDs and logs
 * the changes.
 */
namespace JALLEVIO.BRARALIX.BusinessFacade
{
	using System.Collections;
	using System.Data.SqlClient;
	using JALLEVIO.BRARALIX.Common;
	using JALLEVIO.BRARALIX.Common.Data;
	using JALLEVIO.BRARALIX.DataAccess;

	public class ContactSystem
	{
		private ContactTypeData contactTypeData = new ContactTypeData();
		private ContactData contactData				  = new ContactData();

		public ContactTypes GetContactTypes(string countryCode )
		{
			return contactTypeData.GetContactTypes(countryCode);
		}

		public Contacts GetEmployeeContacts(string employeeIDs)
		{
			return contactData.GetEmployeeContacts(employeeIDs);
		}

		public Contacts GetEmployeeContacts(int employeeID)
		{
			Contacts buf = contactData.GetEmployeeContacts(employeeID);
			// The returned collection carries the requested employee ID.
			buf.EmployeeID = employeeID;
			return buf;
		}

		public Contacts GetContacts()
		{
			return contactData.GetContacts();
		}

		public void UpdateEmployeeContacts(Contacts contacts)
		{
			contactData.UpdateContacts(contacts);			
		}

		public void UpdateContactTypes(ContactTypes contactTypes, 
			ref Translations translations, SqlTransaction transaction)
		{
			Hashtable updatedRows, insertedRows, deletedRows;

			// Changed rows are gathered before the save, so these sets feed both the translation
			// update and the change log.
			DataHelper.GetChangedRowTables(contactTypes, "TYPE_ID", 
				out updatedRows, out insertedRows, out deletedRows);
			contactTypeData.UpdateContactTypes(contactTypes, transaction);
			// Only the updated rows, keyed by TYPE_ID, are passed to the translations.
			translations.UpdateValueIDs(TranslationTypes.CONTACT, 
				updatedRows, "TYPE_ID");

			LogSystem.AddAsChangesToMemLog("Contact types", updatedRows, 
				insertedRows, deletedRows);
		}
	}
}
