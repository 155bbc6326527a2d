using System;
using System.Collections.Specialized;

namespace BelreVo.TaskPane.Lib.Outlook
{
    public class HttpUtilities
    {
        public static string AnchorKey = "anchor";

        /// <summary>
        /// Example: "page?a=1&amp;b=x=y#top" gives a=1, b=x=y and anchor=top. Returns null unless
        /// there is exactly one '?', at most one '#' after it, and at least one named key. Values
        /// are not URL-decoded.
        /// </summary>
        public static NameValueCollection ParseQueryString(string query)
        {
            if (query == null)
            {
                throw new ArgumentNullException("query");
            }

            NameValueCollection result = new NameValueCollection();

            // if it contains one '?' and after that contains one '#' then make the assumption that
            // we have a hash anchor on the querystring and not the webpage hash

            string[] urlQuestionSplit = query.Split('?');
            if (urlQuestionSplit.Length != 2)
            {
                return null;
            }

            string[] anchorSplit = urlQuestionSplit[1].Split('#');

            if (anchorSplit.Length > 2)
            {
                return null;
            }

            if (anchorSplit.Length == 2)
            {
                result.Add(AnchorKey, anchorSplit[1]);
            }

            string[] queryFragments = anchorSplit[0].Split('&');
            foreach (string fragment in queryFragments)
            {
                string[] newQueryParameters = fragment.Split('=');
                if (newQueryParameters.Length == 1)
                {
                    // Fragments without '=', including the empty fragment from "a=1&", go under
                    // the null key. HasKeys does not count that key.
                    result.Add(null, newQueryParameters[0]);
                }
                else if (newQueryParameters.Length == 2)
                {
                    result.Add(newQueryParameters[0], newQueryParameters[1]);
                }
                else if (newQueryParameters.Length > 2)
                {
                    // Values that contain '=' themselves keep everything after the first '='
                    result.Add(newQueryParameters[0], fragment.Substring(newQueryParameters[0].Length + 1));
                }
            }

            return result.HasKeys() ? result : null;
        }
    }
}
