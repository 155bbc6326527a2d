using System;
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    internal static class SizeExtensions
    {
        /// <summary>
        /// The size grown (or, for negative amounts, shrunk) by the given amounts, never below zero.
        /// </summary>
        public static Size WithAdjustedWidthAndHeight(this Size size, double widthAdjustment, double heightAdjustment)
        {
            return new Size(Math.Max(0, size.Width + widthAdjustment), Math.Max(0, size.Height + heightAdjustment));
        }
    }
}
