/*
 * Translation languages LT, NO, SE and RU numbered 0 to 3.
 */
namespace JALLEVIO.BRARALIX.Common {
	public enum TranslationLanguages {
		LT = 0,
		NO = 1,
		SE = 2,
		RU = 3
	}
}
