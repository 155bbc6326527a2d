/*
 * Four integer retracement mode codes, numbered 0 through 3.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum FibonacciRetracementsMode: int
	{
		RETRACEMENTS_MODE_AUTO = 0,
		RETRACEMENTS_MODE_REVERSE_AUTO = 1,
		RETRACEMENTS_MODE_UPTREND = 2,
		RETRACEMENTS_MODE_DOWNTREND = 3,
	}
}
