/*
 * Enumerates clocking event codes, using Undefined as -1, FirstTimeClockIn as 0 and single-bit
 * flag values, with DepChange as 0x11.
 */
using System.Data.SqlClient;
using System.Xml.XPath;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.TerminalFacade.Data;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    public enum ClockingCodes
    {
        Undefined       = -1,
        FirstTimeClockIn= 0,
        ClockIn			= 0x1,
        ClockOut		= 0x8,
        BreakIn			= 0x2,
        BreakOut		= 0x4,
        Failed			= 0x10,
        DepChange       = 0x11
    }
}
