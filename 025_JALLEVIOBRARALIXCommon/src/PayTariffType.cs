/*
 * Pay tariff kinds stored as character codes 'F', 'I' and 'O'.
 */
using System;

namespace JALLEVIO.BRARALIX.Common {
	public enum PayTariffType {
		Fixed = 'F',
		Index = 'I',
		OtherSum = 'O'
	}
}
