/*
 * Five int gradient style codes numbered 0 through 4.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum GradientStyle: int
	{
		GRADIENT_NONE = 0,
		GRADIENT_HALF = 1,
		GRADIENT_FULL_IO = 2,
		GRADIENT_FULL_OI = 3,
		GRADIENT_RADIAL = 4,
	}
}
