using System;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using Timer = System.Windows.Forms.Timer;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// Various utility methods
    /// </summary>
    public static class JagUtilities
    {
        /// <summary>
        /// A helper method to convert the passed width and height to the DPI-compensated width and height.  The
        /// compensation is based on the DPI settings of the passed form.
        /// </summary>
        /// <param name="width">The width of the window</param>
        /// <param name="height">The height of the window</param>
        /// <param name="form">The form to use when targeting DPI</param>
        public static void ConvertToDpiEquivalent(ref float width, ref float height, Form form)
        {
            if (form == null)
            {
                return;
            }
            using (Graphics graphics = form.CreateGraphics())
            {
                // 96 DPI is the 100% baseline. At 144 DPI a width of 765 becomes 1147.5.
                width = width * (graphics.DpiX / 96f);
                height = height * (graphics.DpiY / 96f);
            }
        }

        /// <summary>
        /// Gets the coordinates to place the current window so that it is centered in
        /// the input parent window.
        /// </summary>
        /// <returns>The coordinates to be used </returns>
        public static Coordinates GetCenterWindowCoordinates(float windowWidth, float windowHeight, IntPtr parentHandle)
        {
            // Null tells the caller to leave the window where it is.
            if (parentHandle == IntPtr.Zero)
                return null;

            var windowRect = new WinApi.RECT();
            var coords = new Coordinates();

            // If GetWindowRect fails, the result stays at 0,0 rather than null.
            if (WinApi.GetWindowRect(parentHandle, ref windowRect))
            {
                // Example: parent Left 100, Width 1000 and window width 500 give 100 + 500 - 250 =
                // 350. The result is truncated to int.
                coords.Left = (int)(windowRect.Left + (windowRect.Width / 2) - (windowWidth / 2));
                coords.Top = (int)(windowRect.Top + (windowRect.Height / 2) - (windowHeight / 2));
            }
            
            return coords;
        }

        public class Coordinates
        {
            public int Left;
            public int Top;

            public Coordinates()
            {
                Left = 0;
                Top = 0;
            }
        }
    }
}
