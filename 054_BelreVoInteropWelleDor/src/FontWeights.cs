/*
 * Five font weight codes from 100 to 900, passed as int.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum FontWeights: int
	{
		FC_WEIGHT_THIN = 100,
		FC_WEIGHT_NORMAL = 400,
		FC_WEIGHT_MEDIUM = 500,
		FC_WEIGHT_BOLD = 700,
		FC_WEIGHT_HEAVY = 900,
	}
}
