/*
 * Helpers for strings and StringBuilder: hex-to-text decoding, matching against a list of
 * prefixes, appending a bare line feed, and case-insensitive equality.
 */
using System;
using System.Linq;
using System.Text;

namespace EvtaTra.Utilities.ExtensionMethods
{
    public static class StringExtensions
    {
        public static readonly char LineFeedChar = '\n';
        public static readonly string LineFeedString = LineFeedChar.ToString();

        /// <summary>
        /// Reads each pair of hex digits as one byte and decodes the bytes as UTF-16 little-endian,
        /// so "4100" gives "A"; an odd-length string makes the last Substring throw.
        /// </summary>
        public static string HexToUnicode(this string hex)
        {
            var bytesCount = hex.Length;
            var bytes = new byte[bytesCount / 2];
            for (int i = 0; i < bytesCount; i += 2)
            {
                bytes[i / 2] = Convert.ToByte(hex.Substring(i, 2), 16);
            }
            UnicodeEncoding enc = new UnicodeEncoding();

            return enc.GetString(bytes);
        }

        public static bool StartsWithAnyOf(this string source, string[] prefixes, StringComparison comparison)
        {
            // True as soon as one prefix matches; an empty prefix array gives false.
            return prefixes.Any(prefix => source.StartsWith(prefix, comparison));
        }

        public static void AppendSingleCharacterNewLine(this StringBuilder builder)
        {
            builder.Append(StringExtensions.LineFeedChar);
        }

        public static bool EqualsIgnoreCase(this string first, string second)
        {
            return String.Compare(first, second, StringComparison.CurrentCultureIgnoreCase) == 0;
        }
    }
}
