/*
 * Six hatch pattern codes numbered 0 through 5, stored as int.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum HatchStyle: int
	{
		FC_HATCH_HORIZONTAL = 0,
		FC_HATCH_VERTICAL = 1,
		FC_HATCH_FDIAGONAL = 2,
		FC_HATCH_BDIAGONAL = 3,
		FC_HATCH_CROSS = 4,
		FC_HATCH_DIAGCROSS = 5,
	}
}
