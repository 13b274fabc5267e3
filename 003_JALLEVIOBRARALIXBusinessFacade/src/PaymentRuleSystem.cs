/*
 * Reads payment rules straight from the data layer, and saves edits in three steps: it first
 * splits the rows into existing, new and changed sets keyed by the ID column, then saves them in
 * the caller's transaction, then writes the split to the memory log.
 */
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
    public class PaymentRuleSystem
    {
		#region fields

		private PaymentRuleData paymentRuleData = new PaymentRuleData();					// data access object

		#endregion fields
		
		#region public methods
		
		public PaymentRules GetPaymentRules()
		{
			return paymentRuleData.GetPaymentRules();
		}

		public void UpdatePaymentRules(PaymentRules paymentRules, SqlTransaction transaction)
		{
			Hashtable existingRows;
			Hashtable newRows;
			Hashtable changedRows;

			DataHelper.GetChangedRowTables(paymentRules, "ID", out existingRows, 
				out newRows, out changedRows);

			paymentRuleData.UpdatePaymentRules(paymentRules, transaction);
			// If the save throws, this line is not reached, so nothing is logged.
			LogSystem.AddAsChangesToMemLog("Payment rules", existingRows, newRows, changedRows);
		}
		
		#endregion public methods

    }
}
