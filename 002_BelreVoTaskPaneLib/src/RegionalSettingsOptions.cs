/*
 * Option values. None is zero and PreserveCurrencySymbol is the single bit 1.
 */
namespace BelreVo.TaskPane.Lib
{
    public enum RegionalSettingsOptions
    {
        None,
        PreserveCurrencySymbol = 0x1
    }
}
