/*
 * Splits query and link strings into name/value collections. A piece with no '=' is stored under a
 * null key. Everything after the first '=' is the value, so "k=a=b" gives k = "a=b".
 */
using System;
using System.Collections.Specialized;

namespace BelreVo.Platform.Browser {

    public class HttpUtilities {
        /// <summary>
        /// The whole string is unescaped before splitting, so an encoded "%26" or "%3D" then acts
        /// as a separator. A '+' and an encoded "%2B" both end up as spaces. For example,
        /// "a=1&amp;b=x%3Dy" gives a=1 and b="x=y". An empty string yields one null-keyed empty
        /// value.
        /// </summary>
        public static NameValueCollection ParseQueryString(string query) {
            if (query == null) {
                throw new ArgumentNullException("Argument was null");
            }
                
            NameValueCollection result = new NameValueCollection();
            foreach (string pair in Uri.UnescapeDataString(query).Replace('+', ' ').Split(new char[] { '&' })) {
                string[] name_value = pair.Split(new char[] { '=' });
                if (name_value.Length == 1) {
                    result.Add(null, name_value[0]);
                }
                else if (name_value.Length == 2) {
                    result.Add(name_value[0], name_value[1]);
                }
                else if (name_value.Length > 2) {
                    result.Add(name_value[0], pair.Substring(name_value[0].Length + 1));
                }
            }

            return result;
        }

        /// <summary>
        /// Parameters are read only when the link holds exactly one '?'. Nothing is unescaped here.
        /// The result is null unless at least one named key was found, so "page?flag" returns null.
        /// </summary>
        public static NameValueCollection ParseLinkString(string link) {
            if (link == null) {
                throw new ArgumentNullException("Argument was null");
            }

            NameValueCollection parameter = new NameValueCollection();
            string[] url_parameter = link.Split(new char[] { '?' });
            if (url_parameter.Length == 2) {
                foreach (string pair in url_parameter[1].Split(new char[] { '&' })) {
                    string[] name_value = pair.Split(new char[] { '=' });
                    if (name_value.Length == 1) {
                        parameter.Add(null, name_value[0]);
                    }
                    else if (name_value.Length == 2) {
                        parameter.Add(name_value[0], name_value[1]);
                    }
                    else if (name_value.Length > 2) {
                        parameter.Add(name_value[0], pair.Substring(name_value[0].Length + 1));
                    }
                }
            }
            return (parameter.HasKeys()) 
                ? parameter
                : null;
        }
    }
}
