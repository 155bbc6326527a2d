/*
 * Lowercases only the first character using the invariant culture, so "TextUpdates" becomes
 * "textUpdates". An empty input returns an empty string.
 */
namespace BelreVo.Utilities.Office.Finster.Utilities
{
    internal static class StringUtilities
    {
        public static string LowerCaseInitialLetter(string s)
        {
            if (s.Length > 0)
            {
                return char.ToLowerInvariant(s[0]) + s.Substring(1);
            }
            else
            {
                return string.Empty;
            }
        }
    }
}
