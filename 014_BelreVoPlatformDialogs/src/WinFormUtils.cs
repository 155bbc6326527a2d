/*
 * Win32 and DPI helpers for the WinForms dialog host. The P/Invoke pair greys out or enables the
 * system-menu Close item. The conversion helpers read the screen DPI and scale between
 * device-independent units and pixels, falling back to 96 DPI when the DPI cannot be read.
 * MinMaxSizeConvert chains the browser-to-window converters with the DIP-to-pixel step to produce
 * form size limits.
 */
namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows;

    using BelreVo.Utilities.Atlas;

    internal static class WinFormUtils
    {
        /// <summary>
        /// The system-menu command id and the EnableMenuItem flags used by the form's
        /// SetCloseButton.
        /// </summary>
        public const int SC_CLOSE = 0xF060;
        public const int MF_ENABLED = 0x0;
        public const int MF_GRAYED = 0x1;

        [DllImport("user32.dll")]
        public static extern IntPtr GetSystemMenu(IntPtr hWnd, bool revert);

        [DllImport("user32.dll")]
        public static extern int EnableMenuItem(IntPtr hMenu, int IDEnableItem, int enable);

        /// <summary>
        /// Converts from device-independent units to pixels
        /// </summary>
        /// <param name="unitX">Horizontal size in dip.</param>
        /// <param name="unitY">Vertical size in dip.</param>
        /// <param name="pixelX">Horizontal size in pixel</param>
        /// <param name="pixelY">Vertical size in Pixel</param>
        public static void ConvertDipToPixel(double unitX, double unitY, out int pixelX, out int pixelY)
        {
            double dpiX = 96.0;
            double dpiY = 96.0;
            try
            {
                // A Graphics created for the null window handle reports the desktop DPI; 96 is the
                // unscaled baseline.
                using (Graphics graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
                {
                    dpiX = graphics.DpiX;
                    dpiY = graphics.DpiY;
                }
            }
            catch (Exception ex)
            {
                Log.Warn("Failed to get system DPI setting, will use default 96.0 as system DPI", ex);
            }

            // The cast truncates toward zero. At 144 DPI, 100 dip gives 150 pixels, while 101 dip
            // gives 151.5, which is stored as 151.
            pixelX = (int)(dpiX / 96.0 * unitX);
            pixelY = (int)(dpiY / 96.0 * unitY);
        }

        public static void ConvertPixelToDip(int pixelX, int pixelY, out double unitX, out double unitY)
        {
            double dpiX = 96.0, dpiY = 96.0;

            try
            {
                using (var graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
                {
                    dpiX = graphics.DpiX;
                    dpiY = graphics.DpiY;
                }
            }
            catch (Exception)
            {
            }

            // Divides by the scale factor, the reverse of ConvertDipToPixel; at 120 DPI, 150
            // pixels give 120 dip. If the DPI cannot be read, the 96 default is used without
            // logging.
            unitX = pixelX / (dpiX / 96.0);
            unitY = pixelY / (dpiY / 96.0);
        }

        /// <summary>
        /// Convert the min/max size in Browser domain to Window domain
        /// </summary>
        /// <param name="width">content min width</param>
        /// <param name="height">content min height</param>
        /// <param name="thickness">resize frame thickness</param>
        /// <returns>a Size object</returns>
        public static System.Drawing.Size MinMaxSizeConvert(double width, double height, Thickness thickness, bool isMax)
        {
            // A NaN dimension skips the converter and enters the pixel step as 0; that pixel
            // result is overwritten below.
            var windowWidthMin = double.IsNaN(width) ? 0 : StaticConverters.MinWidthMultiConverter.CalculateWindowSize(width, thickness, "Width");
            var windowHeightMin = double.IsNaN(height) ? 0 : StaticConverters.MinHeightMultiConverter.CalculateWindowSize(height, thickness, "Height");
            int x, y;
            WinFormUtils.ConvertDipToPixel(windowWidthMin, windowHeightMin, out x, out y);
            // NaN means no limit: int.MaxValue for a maximum and 0 for a minimum. For example, a
            // NaN width with isMax true gives x = int.MaxValue whatever the DPI.
            if (double.IsNaN(width))
            {
                x = isMax ? int.MaxValue : 0;
            }

            if (double.IsNaN(height))
            {
                y = isMax ? int.MaxValue : 0;
            }

            return new System.Drawing.Size(x, y);
        }
    }
}
