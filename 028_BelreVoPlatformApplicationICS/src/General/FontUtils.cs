/*
 * Converts an integer to a WPF FontWeight; if FromOpenTypeWeight rejects it as out of range, it
 * returns false with Normal weight.
 */
using System;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.General
{
    internal static class FontUtils
    {
        public static bool TryGetFontWeight(int intWeight, out FontWeight fw)
        {
            try
            {
                fw = FontWeight.FromOpenTypeWeight(intWeight);
                return true;
            }
            catch (System.ArgumentOutOfRangeException)
            {
                fw = FontWeights.Normal;
                return false;
            }
        }
    }
}
