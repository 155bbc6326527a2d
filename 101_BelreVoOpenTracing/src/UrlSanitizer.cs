using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Functions to help sanitize URLs/paths for better performance and aggregation
    /// </summary>
    /// <remarks>
    /// <list type="bullets">
    /// <item>Strip down URL from service name to first query parameter (if one is present)</item>
    ///     <list type="bullets">
    ///         <item>Example: /works/{wfid}?foo=bar --> /works/{wfid}</item>
    ///     </list>
    /// <item>Sanitize numbers and IDs within URL to reduce cardinality</item>
    /// </list>
    /// </remarks>
    public static class UrlSanitizer
    {
        /// <summary>
        /// Default replacement string to use when santizing URL parts
        /// </summary>
        public const string IdPlaceHolder = "{}";

        /// <summary>
        /// Path separator within URLs
        /// </summary>
        public const char UrlDelimiter = '/';

        /// <summary>
        /// Path separator within URLs as a string
        /// </summary>
        public const string UrlDelimiterStr = "/";

        /// <summary>
        /// Generator function to create a path sanitizer
        /// </summary>
        /// <param name="sanitizeParts">Function to generate given URL part to be sanitized</param>
        /// <returns></returns>
        /// <remarks>
        /// <para>Treat all parts (not just the leading part) as potentially containing ids.  The leading character should not be modified</para>
        /// <para>Leading character is '/' path separator not seen except for trailing urls from https://x.co/... external references</para>
        /// </remarks>
        public static Func<string, string> SanitizePathGenerator(Func<string, string> sanitizeParts)
        {
            return path =>
                string.IsNullOrWhiteSpace(path) || path[0] != UrlDelimiter
                    ? path
                    : string.Join(UrlDelimiterStr, path.Split(UrlDelimiter).Select(sanitizeParts));
        }

        /// <summary>
        /// Generator function to create a sanitizer with RegEx replacement pattern on URI part
        /// </summary>
        /// <param name="replacePattern">Regex to replace within given url or URL part</param>
        /// <param name="replacement">Replacement pattern to use within replacement operator</param>
        /// <param name="applyToEachUrlPart">Apply <code>replacePattern</code> to each URL part, replacing one at a time, which is slower than applying to entire path at once</param>
        /// <returns>Sanitizer function for in-path replacement</returns>
        public static Func<string, string> SanitizePathGenerator(Regex replacePattern, string replacement = IdPlaceHolder, bool applyToEachUrlPart = true)
        {
            Func<string, string> sanitizer = url => replacePattern.Replace(url, replacement);
            return applyToEachUrlPart ? SanitizePathGenerator(sanitizer) : sanitizer;
        }

        /// <summary>
        /// Generator function to create a Path Sanitizer that <code>replaces</code> a given sub string with <code>replacement</code>
        /// </summary>
        /// <param name="replace">Pattern within path to replace</param>
        /// <param name="replacement">Value to use as replacement of pattern</param>
        /// <param name="applyToEachUrlPart">Apply sanitizer to each URL part, replacing one, which is slower than applying to entire path at once</param>
        /// <returns></returns>
        public static Func<string, string> SanitizePathGenerator(string replace, string replacement = IdPlaceHolder, bool applyToEachUrlPart = true)
        {
            Func<string, string> sanitizer = url => url.Replace(replace, replacement);
            return applyToEachUrlPart ? SanitizePathGenerator(sanitizer) : sanitizer;
        }

        /// <summary>
        /// Determine if given <code>pathPart</code> should be replaced with placeholder replacement
        /// </summary>
        /// <param name="pathPart"></param>
        /// <returns></returns>
        public static string ReplaceIds(string pathPart)
        {
            if (pathPart.Length == 0)
            {
                return pathPart;
            }
            // For IDs that may be like 'a-h' or 'a-F', check for the '-' before checking for length
            var hasDash = false;

            foreach (var c in pathPart)
            {
                var isNumber = char.IsDigit(c);
                // Only IDs are numbers or short hex sequences (i.e. no spaces or other special characters).  We are treating
                // as ID if we see more than 8 hex without dash between values.  According to the following match with many of one,
                // we'd have:
                //  www.12345678.92345678.ab -> www.{}.{}.ab
                // Versus
                // www.1234567892345678A.ab  -> www.{}.ab
                //
                // 1234567892345678A is less likely an ID, but data should drive this.  Pattern above is fine.
                var isHex = 'a' <= c && c <= 'f' || 'A' <= c && c <= 'F';
                var isDash = c == '-';

                if (!isNumber && !isHex && !isDash)
                {
                    return pathPart;
                }
                else if (isHex || isDash)
                {
                    hasDash = true;
                }
            }
            // If no HEX and no '-' (section above), then we are looking at a number and it does not matter the length
            if (!hasDash)
            {
                return IdPlaceHolder;
            }
            // Above we had a mix of hex/numeric and a dash, so we need to check the length to ensure it was not a legitimate number
            return pathPart.Length < 8 ? pathPart : IdPlaceHolder;
        }

        /// <summary>
        /// Generate a sanitzer that tests for ids in the URL Path.
        /// This replaces 9 or numbers or hex sequences of 8 or more with placeholders
        /// </summary>
        public static Func<string, string> StripIdsInRelativePath { get; } = SanitizePathGenerator(ReplaceIds);
    }
}
