/*
 * Static helpers that split a string at the last occurrence of a separator and format dates for
 * display, where DateTime.MinValue means no date and yields an empty string.
 */
using System;

namespace BelreVo.TemplateLibrary
{
    internal class Utilities
    {
        public static (string, string) SplitFromLast(string toSplit, string separator)
        {
            int index = toSplit.LastIndexOf(separator);
            // With no separator the whole string is the first part and the second is empty.
            if (index == -1)
            {
                return (toSplit, "");
            }
            string lastPart = toSplit.Substring(index + separator.Length);
            // The head drops the tail and one separator: for "a/b/c" with "/", lastPart is "c" and
            // the length is 5-1-1=3, giving "a/b".
            return (toSplit.Substring(0, Math.Max(0, toSplit.Length - lastPart.Length - separator.Length)),
                lastPart);
        }

        public static string ClientFacingDateTime(DateTime modtime)
        {
            return modtime == DateTime.MinValue 
                ? "" 
                : modtime.ToShortDateString() + " " + modtime.ToShortTimeString();
        }

        public static string ClientFacingDate(DateTime modtime)
        {
            return modtime == DateTime.MinValue ? "" : modtime.ToShortDateString();
        }
    }
}
