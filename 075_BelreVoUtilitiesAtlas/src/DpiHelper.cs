/*
 * Returns the ratio of the 96 DPI baseline to the window's horizontal and vertical DPI. For
 * example, at 144 DPI each factor is 96/144 ≈ 0.667.
 */
using System;
using System.Drawing;

namespace BelreVo.Utilities.Atlas
{
    public static class DpiHelper
    {
        public static PointF GetDpiScaleFactors(IntPtr hwnd)
        {
            using (var graphics = Graphics.FromHwnd(hwnd))
            {
                float dpiXScaleFactor = 96f / graphics.DpiX;
                float dpiYScaleFactor = 96f / graphics.DpiY;
                return new PointF(dpiXScaleFactor, dpiYScaleFactor);
            }
        }
    }
}
