/*
 * Defines an enum naming two Office applications, Excel and PowerPoint.
 */
namespace BelreVo.Utilities.Office.OiRemote.Charting
{
	static partial class ChartFormattingUtils
	{
		internal enum OfficeAppContext
		{
			/// <summary>
			/// Value 0, so an unset OfficeAppContext defaults to Excel.
			/// </summary>
			Excel,
			PowerPoint
		}
	}
}
