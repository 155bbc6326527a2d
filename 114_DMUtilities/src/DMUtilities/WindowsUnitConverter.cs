/*
 * Converts twips, points and pixels by the screen's dots per inch, read once on first use and kept
 * for the life of the process. Twips pass through TwipsPerPixel (1440 / dpi), points through dpi /
 * 72.
 */
using System;
using System.Drawing;

namespace EvtaTra.Utilities
{
    /// <summary>
    /// Converts between twips (1/1440 inch), logical units (points, 1/72 inch) and pixels of the
    /// screen, at the screen's resolution (96 dots an inch where none can be read).
    /// </summary>
    public static class WindowsUnitConverter
    {
        private const float TwipsPerInch = 1440f;
        private const float PointsPerInch = 72f;

        /// <summary>
        /// Graphics.FromHwnd(IntPtr.Zero) measures the screen; if it throws, 96 on both axes is
        /// used, and Lazy runs this only once even across threads.
        /// </summary>
        private static readonly Lazy<PointF> ScreenDpi = new Lazy<PointF>(() =>
        {
            try
            {
                using (var graphics = Graphics.FromHwnd(IntPtr.Zero))
                {
                    return new PointF(graphics.DpiX, graphics.DpiY);
                }
            }
            catch (Exception)
            {
                return new PointF(96f, 96f);
            }
        });

        /// <summary>
        /// At 96 dpi, 1440 / 96 = 15 twips a pixel, so TwipsToPixelsX(1440) is 96; at 120 dpi it is
        /// 12 twips a pixel.
        /// </summary>
        public static float TwipsPerPixelX() => TwipsPerInch / ScreenDpi.Value.X;

        public static float TwipsPerPixelY() => TwipsPerInch / ScreenDpi.Value.Y;

        public static double TwipsToPixelsX(double twips) => twips / TwipsPerPixelX();

        public static double TwipsToPixelsY(double twips) => twips / TwipsPerPixelY();

        public static double PixelsToTwipsX(double pixels) => pixels * TwipsPerPixelX();

        public static double PixelsToTwipsY(double pixels) => pixels * TwipsPerPixelY();

        /// <summary>
        /// At 96 dpi, 12 points give 12 × 96 / 72 = 16 pixels.
        /// </summary>
        public static double LogicalUnitToPixelsX(double lunit) => lunit * ScreenDpi.Value.X / PointsPerInch;

        public static double LogicalUnitToPixelsY(double lunit) => lunit * ScreenDpi.Value.Y / PointsPerInch;

        public static double PixelsToLogicalUnitX(double pixels) => pixels * PointsPerInch / ScreenDpi.Value.X;

        public static double PixelsToLogicalUnitY(double pixels) => pixels * PointsPerInch / ScreenDpi.Value.Y;
    }
}
