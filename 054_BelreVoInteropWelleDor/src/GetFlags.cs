/*
 * Codes for GetAttribute; 0x3 equals 0x1|0x2, so compare whole values.
 */
namespace BelreVo.Interop.WelleDor
{
	public enum GetFlags: int
	{
		GET_NO_FLAGS = 0,
		GET_DEFAULT_FLAG = 0x1,
		GET_IF_DEFAULT_FLAG = 0x2,
		GET_ROOT_FLAG = 0x3,
		GET_IF_ROOT_FLAG = 0x4,
		GET_PROPERTY_FLAG = 0x5,
	}
}
