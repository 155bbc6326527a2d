/*
 * Left is -1, so zero means both ends, not none.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum HorizontalEnd: int
	{
		HE_LEFT = -1,
		HE_BOTH = 0,
		HE_RIGHT = 1,
		HE_NONE = 2,
	}
}
