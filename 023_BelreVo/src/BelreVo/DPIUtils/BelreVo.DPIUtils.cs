/*
 * Holds the two icon sizes that GetImage picks between before DPI scaling.
 */
namespace BelreVo.DPIUtils
{
    public enum IconSize
    {
        Small,
        Large
    }
}
