/*
 * Passes terminal, terminal-dependency and terminal-message reads and writes through to two
 * data-access objects, logging the row changes when terminals are updated.
 */
using System;
using System.Collections;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class TerminalSystem
	{
		public TerminalSystem() {}

		private TerminalData data = new TerminalData();

		public Terminals GetTerminals()
		{
			return this.data.GetTerminals();
		}
		public void UpdateTerminals(Terminals terminals)
		{
			Hashtable addedRows, changedRows, deletedRows;
			// Added, changed and deleted rows are keyed by the ID column and collected before the
			// first save, so the later steps see this call's edits.
			DataHelper.GetChangedRowTables(terminals, "ID", out addedRows, out changedRows, out deletedRows);
			this.data.UpdateTerminals(terminals);
			// A second save runs only when ReplaceRepTerminals returns true for the added rows.
			if(terminals.ReplaceRepTerminals(addedRows))
				this.data.UpdateTerminals(terminals);
			LogSystem.AddAsChangesToMemLog("Terminals", addedRows, changedRows, deletedRows);
		}

		// TerminalDep
		private TerminalDepData depData = new TerminalDepData();

		public TerminalDeps GetTerminalDeps()
		{
			return this.depData.GetTerminalDeps();
		}
		public void UpdateTerminalDeps(TerminalDeps terminalDeps)
		{
			this.depData.UpdateTerminalDeps(terminalDeps);
		}
		public TerminalMsgs GetTerminalMsgs(DateTime startDate, DateTime endDate)
		{
			return this.data.GetTerminalMsgs(startDate, endDate);
		}
	}
}
