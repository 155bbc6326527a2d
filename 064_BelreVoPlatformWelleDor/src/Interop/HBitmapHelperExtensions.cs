/*
 * Asks a chart to draw into a SafeHBitmap by sending the named action "RenderToHBitmap" with the
 * bitmap's handle, size and DPI.
 */
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.WelleDor.Interop
{
    public static class HBitmapHelperExtensions
    {
        #region Extension Methods
        /// <summary>
        /// Renders the chart to the bitmap.
        /// </summary>
        public static void RenderToHBitmap(this WelleDorBase chart, SafeHBitmap bitmap)
        {
            // Width and Height are the unscaled values, while the buffer itself holds ScaledWidth
            // × ScaledHeight pixels.
            chart.ObjectAction(
                    string.Empty,
                    0,
                    "RenderToHBitmap",
                    new[] {
                        bitmap.DangerousGetHandle().ToInt32(), 
                        bitmap.Width, 
                        bitmap.Height, 
                        bitmap.DPI
                    });
        }
        #endregion
    }
}
