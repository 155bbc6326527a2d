using System;
using System.Collections.Generic;
using System.Text;


namespace BelreVo.Platform.Application.ICS.General
{
    ///<summary>
    /// Contains all the wonderful extension methods for strings
    ///</summary>
    public static class StringExtensions
    {
        /// <summary>
        /// Iterates through the replacements list replacing all occurrences of the first cell
        /// with that of all occurrences of the second cell
        /// </summary>
        /// <param name="s">The string to perform the replacements on</param>
        /// <param name="replacements">The list of replacement pairs</param>
        /// <returns>The replaced string after iteration through the replacements list</returns>
        public static string ReplaceMultiple(this string s, List<Pair<String, String>> replacements)
        {
            // A null list returns s unchanged. A null s with a non-null list throws.
            if (replacements == null)
                return s;

            StringBuilder sb = new StringBuilder(s);

            // Replacements run in order, so later pairs also act on the text produced by earlier
            // ones. An empty First makes StringBuilder throw.
            foreach (var replacement in replacements)
                sb.Replace(replacement.First, replacement.Second);

            return sb.ToString();
        }

        ///<summary>
        /// Check string for occurencr of substring in the specified <seealso cref="System.StringComparison"/>
        ///</summary>
        public static bool Contains(this string outsideStr, string subStr, StringComparison compareType)
        {
            return outsideStr.IndexOf(subStr, compareType) >= 0;
        }

        ///<summary>
        /// Reverse all elements in a string
        ///</summary>
        public static String StrReverse(this String str)
        {
            char[] charary = str.ToCharArray();
            // Swaps the ends toward the middle. A surrogate pair is split into reversed halves.
            for (int middle = 0, last = str.Length - 1;
                 middle < last;
                 middle++, last--)
            {
                char swap = charary[last];
                charary[last] = charary[middle];
                charary[middle] = swap;
            }
            return new String(charary);
        }

        /// <summary>
        /// Gets all the words contained in a sentence.
        /// </summary>
        public static IEnumerable<String> GetWords(this string word)
        {
            // A null separator array splits on any whitespace, and empty entries are dropped.
            return word.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Returns a new string in which characters are removed from the beginning and
        /// end of this string based on a given predicate. Trim characters as long as
        /// the given predicate returns true.
        /// </summary>
        /// <param name="s">The non-null string to remove characters from.</param>
        /// <param name="shouldTrim">A non-null predicate to determine if the character should be removed.</param>
        /// <returns>A string.</returns>
        /// <exception cref="ArgumentNullException">The <paramref name="shouldTrim"/> must not be null.</exception>
        public static string Trim(this string s, Func<char, bool> shouldTrim)
        {
            if (s == null)
                throw new ArgumentNullException("s");
            if (shouldTrim == null)
                throw new ArgumentNullException("shouldTrim");

            int lo = 0;
            while (lo < s.Length && shouldTrim(s[lo]))
                lo++;

            int hi = s.Length - 1;
            while (hi >= 0 && shouldTrim(s[hi]))
                hi--;

            // lo > hi happens when every character is trimmed. Example: "xx" gives lo=2, hi=-1.
            if (lo > hi)
                return String.Empty;

            return s.Substring(lo, hi - lo + 1);
        }
    }
}
