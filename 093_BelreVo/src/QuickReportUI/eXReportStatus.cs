/*
 * Report status codes numbered explicitly 1 to 4, so no member has the default value 0.
 */
namespace QuickReportUI
{
	public enum eXReportStatus : int
	{
		eVisible = 1,
		eDeleted = 2,
		eToEdit = 3,
		eEdited = 4
	};
}
