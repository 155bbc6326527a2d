/*
 * Computes a small and a large icon rectangle once, scaled from 16 and 32 pixels by the screen
 * DPI. Scale then returns the stored copy that matches the requested size. No work is done per
 * call.
 */
using System;
using System.Drawing;

namespace BelreVo.DPIUtils
{
    public class DPIScaler
    {
        private static readonly Rectangle _scaledSmallSize;
        private static readonly Rectangle _scaledLargeSize;

        //used to scale item sizes for the current DPI
        public static Rectangle Scale(IconSize iconSize)
        {
            // Any value other than Small gets the 32-pixel-based size, not only a value meaning
            // large.
            if (iconSize != IconSize.Small)
            {
                return _scaledLargeSize;
            }
            return _scaledSmallSize;
        }

        /// <summary>
        /// A static constructor runs once before the first use of Scale, so both readonly fields
        /// are set before they can be read.
        /// </summary>
        static DPIScaler() // static constructor
        {
            float dpiX;
            float dpiY;
            try
            {
                // A graphics object for the null window handle reads the screen DPI. On any
                // exception, both axes fall back to 96, the unscaled baseline.
                using (Graphics dpiScaleGraphics = Graphics.FromHwnd(IntPtr.Zero))
                {
                    dpiX = dpiScaleGraphics.DpiX;
                    dpiY = dpiScaleGraphics.DpiY;
                }
            }
            catch
            {
                dpiX = 96; dpiY = 96;
            }

            // Each axis scales on its own and the int cast truncates. At 144 DPI the small size is
            // 24 and the large is 48; at 120 DPI they are 20 and 40.
            int smallCX = (int)((16.0 * dpiX) / 96);
            int smallCY = (int)((16.0 * dpiY) / 96);

            int largeCX = (int) ((32.0 * dpiX) / 96);
            int largeCY = (int)((32.0 * dpiY) / 96); 

            _scaledSmallSize = new Rectangle(0, 0, smallCX, smallCY);
            _scaledLargeSize = new Rectangle(0, 0, largeCX, largeCY);
        }
    }
}
