/*
 * Terminal message kinds in blocks of hundreds: 1xx for terminal, 2xx for employee and 3xx for
 * department, each with Def, Timed and plain variants.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum TerminalMsgTypes {
		Unknown = -1,
		TerminalDef = 100,
		TerminalTimed = 101,
		Terminal = 102,
		EmployeeDef = 200,
		EmployeeTimed = 201,
		Employee = 202,
		DepartmentDef = 300,
		DepartmentTimed = 301,
		Department = 302
	}
}
