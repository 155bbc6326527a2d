/*
 * Integer codes: eCompany is 1, the next four count up to 5, then eCustom is 105 and eRegion 107.
 */
namespace QuickReportUI
{
	public enum eCodeOr : int
	{
		eCompany	= 1,
		eCountry,
		eMktCap,
		eCurrency,
		eSector,
		eCustom		= 105,
		eRegion		= 107,
	};
}
