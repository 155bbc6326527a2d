/*
 * Five series data kinds: high, low and close price, volume, and total return.
 */
namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    public enum SeriesDataType
    {
        HIGH_PRICE,
        LOW_PRICE,
        CLOSE_PRICE,
        VOLUME,
        TOTAL_RETURN
    }
}
