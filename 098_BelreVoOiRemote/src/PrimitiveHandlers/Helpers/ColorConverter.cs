using System;
using System.Globalization;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Provides conversion helpers between other color formats and the OLE COLOR format
    /// expected by ActiveGraph and ALVATEC.Chart: a 32-bit value in BGR order (COLORREF layout, <c>0x00BBGGRR</c>)
    /// where the lowest byte is Red, the next is Green, the next is Blue and the highest byte is zero.
    /// </summary>
    internal static class ColorConverter
    {
        /// <summary>
        /// Converts a hex color string to the OLE COLOR format used by ActiveGraph and ALVATEC.Chart.
        /// The input wire format is <c>#RRGGBB</c> (HTML/CSS convention, Alpha omitted); the hash
        /// prefix is optional. The output is a <c>System.Int32</c> in COLORREF (BGR) layout:
        /// the lowest byte is Red, the next is Green, the next is Blue, and the highest byte is zero.
        /// </summary>
        /// <param name="hexColor">Color string with an optional <c>#</c> prefix followed by exactly six hex digits (e.g. <c>"#1A2B3C"</c> or <c>"1A2B3C"</c>), with R, G, B components scaled 0-255.</param>
        /// <returns>The color as an OLE COLOR integer (e.g. <c>#1A2B3C</c> returns <c>0x003C2B1A</c>).</returns>
        /// <exception cref="ArgumentException">Thrown when the value is null, empty, not six hex digits after trimming the optional prefix, or contains non-hex characters.</exception>
        internal static int HexToOleColor(string hexColor)
        {
            if (String.IsNullOrEmpty(hexColor))
            {
                throw new ArgumentException("Color value cannot be null or empty.", nameof(hexColor));
            }

            // TrimStart removes every leading '#', so "##1A2B3C" is accepted as well.
            string hex = hexColor.TrimStart('#');

            // The length check stops Substring from running past the end and also rejects the
            // three-digit shorthand such as "#abc".
            if (hex.Length != 6)
            {
                throw new ArgumentException($"Invalid hex color format: '{hexColor}'. Expected #RRGGBB.");
            }

            try
            {
                // HexNumber does not accept a "0x" prefix, so bad pairs throw FormatException and
                // are reported as ArgumentException below.
                int r = Int32.Parse(hex.Substring(0, 2), NumberStyles.HexNumber);
                int g = Int32.Parse(hex.Substring(2, 2), NumberStyles.HexNumber);
                int b = Int32.Parse(hex.Substring(4, 2), NumberStyles.HexNumber);

                // Example: "#1A2B3C" gives r=0x1A, g=0x2B, b=0x3C, and the result is 0x003C2B1A.
                // The top byte is always zero, so the value is never negative.
                return (b << 16) | (g << 8) | r;
            }
            catch (FormatException)
            {
                throw new ArgumentException($"Invalid hex color format: '{hexColor}'. Expected #RRGGBB with valid hex characters.");
            }
        }
    }
}
