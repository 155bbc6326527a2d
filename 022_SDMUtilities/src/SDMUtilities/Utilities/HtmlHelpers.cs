using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using mshtml;

namespace SDMUtilities.Utilities
{
    public static class HtmlHelpers
    {
        /// <summary>
        /// Returns a boolean indicating whether the provided element is an anchor in which the user clicked.
        /// </summary>
        public static bool IsHyperLinkClicked(this HtmlElement element)
        {
            // Any element that has an href counts as a link, not only A tags.
            return element != null && (element.TagName == "A" || !string.IsNullOrEmpty(element.GetAttribute("href")));
        }

        /// <summary>
        /// Returns a boolean indicating whether the provided element is an Input tag in which the user clicked.
        /// </summary>
        public static bool IsClickedInsideTextBox(this HtmlElement element)
        {
            return element != null && element.TagName == "INPUT";
        }

        public static string GetSelectedHyperLink(this HtmlElement element)
        {
            if (element == null)
            {
                return String.Empty;
            }

            string url;
            return element.TryGetClickedHyperLink(out url) ? url : String.Empty;
        }

        /// <summary>
        /// We're currently supporting file paths and other "normal" URLs. So we ignore anything that includes this string as it will never work
        /// </summary>
        public static bool IsJavascriptLinkClicked(this HtmlElement element)
        {
            // Matches "javascript:" anywhere in the element's outer HTML, including in child
            // elements or text, ignoring case.
            return element != null && element.OuterHtml.IndexOf("javascript:", StringComparison.InvariantCultureIgnoreCase) >= 0;
        }

        /// <summary>
        /// If clicked link is really a link it sets @param url to its' address and returns true. Else returns false
        /// </summary>
        public static bool TryGetClickedHyperLink(this HtmlElement element, out string url)
        {
            if (element == null)
            {
                url = string.Empty;
                return false;
            }

            url = element.GetAttribute("href");
            return !string.IsNullOrEmpty(url);
        }

        /// <summary>
        /// Modifies the keystroke (out of the event args, e.g. "A") by taking into account modifier (alt, shift and ctrl) keystrokes which were pressed together with it. The end result is a Forms.Keys instance that is a combination of modifiers and keystroke key (e.g. Ctrl+Shift+A).
        /// </summary>
        public static Keys GetHtmlKeyStrokeKeys(this HtmlElementEventArgs args)
        {
            // KeyPressedCode is used as the key code, and each pressed modifier is OR-ed in as a
            // flag. Ctrl+Shift with code 65 gives Keys.A | Keys.Control | Keys.Shift.
            var keys = (Keys)args.KeyPressedCode;
            if (args.AltKeyPressed)
            {
                keys = keys | Keys.Alt;
            }

            if (args.CtrlKeyPressed)
            {
                keys = keys | Keys.Control;
            }

            if (args.ShiftKeyPressed)
            {
                keys = keys | Keys.Shift;
            }

            return keys;
        }

        /// <summary>
        /// Removes the specific style(styleName) from web browser's body layout.
        /// </summary>
        /// <param name="body"></param>
        /// <param name="styleName"></param>
        public static void RemoveStyle(this HtmlElement body, string styleName)
        {
            var oldStyle = body.Style;
            if (String.IsNullOrEmpty(oldStyle))
            {
                return;
            }

            // Only the first occurrence of styleName is removed.
            body.Style = RemoveStyleAttribute(oldStyle, styleName);
        }

        /// <summary>
        /// Sets the web browser body's style to the given (styleName, styleValue).
        /// </summary>
        /// <param name="body"></param>
        /// <param name="styleName"></param>
        /// <param name="styleValue"></param>
        public static void SetStyle(this HtmlElement body, string styleName, string styleValue)
        {
            var oldStyle = body.Style;
            // The old entry is removed first so the new pair is not duplicated; the new pair is
            // then put at the front of the style.
            string cleanedStyle = RemoveStyleAttribute(oldStyle, styleName);
            var newStyle = AddStyleAttribute(cleanedStyle, styleName, styleValue);
            body.Style = newStyle;
        }

        /// <summary>
        /// Removes text from the first ordinal match of key up to, but not including, the next ';',
        /// or to the end. "color: red; width: 5px" with key "color" gives "; width: 5px". A key
        /// must start the text or follow ';' or whitespace, so "width" inside "max-width" is skipped.
        /// </summary>
        private static string RemoveStyleAttribute(string styleString, string key)
        {
            if (!String.IsNullOrEmpty(styleString) && styleString.Contains(key))
            {
                var startIndex = styleString.IndexOf(key, StringComparison.Ordinal);
                while (startIndex > 0 && styleString[startIndex - 1] != ';' && !Char.IsWhiteSpace(styleString[startIndex - 1]))
                {
                    startIndex = styleString.IndexOf(key, startIndex + 1, StringComparison.Ordinal);
                }
                if (startIndex < 0)
                {
                    return styleString;
                }
                var endIndex = styleString.IndexOf(';', startIndex);
                if (endIndex < 0)
                {
                    endIndex = styleString.Length;
                }
                return styleString.Remove(startIndex, endIndex - startIndex);
            }
            return styleString;
        }

        private static string AddStyleAttribute(string styleString, string key, string value)
        {
            if (styleString == null)
            {
                styleString = "";
            }

            // Example: key "color", value "red" on "width: 5px" gives "color: red; width: 5px".
            return styleString.Insert(0, String.Format("{0}: {1}; ", key, value));
        }
    }
}
