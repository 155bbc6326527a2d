/*
 * Shared converter instances used by MinMaxSizeConvert; the height converter uses Extra 32 and the
 * width converter Extra 2.
 */
namespace BelreVo.Platform.Dialogs
{
    internal static class StaticConverters
    {
        public static MinMaxDimensionFromBrowserConverter MinHeightMultiConverter = new MinMaxDimensionFromBrowserConverter { Extra = 32 };
        public static MinMaxDimensionFromBrowserConverter MinWidthMultiConverter = new MinMaxDimensionFromBrowserConverter { Extra = 2 };
    }
}
