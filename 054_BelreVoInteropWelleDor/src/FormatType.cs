/*
 * Two int codes, 0 and 1, selecting annotations or quick labels.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum FormatType: int
	{
		FORMAT_ANNOTATIONS = 0,
		FORMAT_QUICKLABELS = 1,
	}
}
