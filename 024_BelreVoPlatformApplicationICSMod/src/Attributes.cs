/*
 * Stores one layer of chart attributes as a name-to-value map. Names are trimmed of spaces when
 * written and replace any earlier value. Static helpers convert between the map, "name=value"
 * style strings and key/value pairs by delegating to FdsChartUtilities. IsIcsAttr tells whether a
 * name belongs to a fixed set of chart-level attributes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class Attributes
    {
        private Dictionary<string, string> _attributes;

        /// <summary>
        /// Held in upper case; IsIcsAttr upper-cases its input with the invariant culture before
        /// looking it up, so matching ignores case.
        /// </summary>
        private static readonly ISet<string> _icsAttributes = new HashSet<string> { 
            "SERIESNUMBER", 
            "VISIBLE", 
            "CLIPSUBPLOT",
            "CROSSHAIRSDRAWMARKER",
            "MAXXPLOTFACTOR", 
            "XZOOMGROUP",
            "XZOOMSLIDERSTICKYMODE",
            "RESIZEALLAXESONZOOM",
            "EMPTYMESSAGE",
            "COLORISINDEX",
            "ONYAXIS",
            "FREQUENCY",
            "AXISRESETONDATACHANGE",
            "TOOLTIPLABELMASK",
            "XZOOMENABLED",
            "TOOLTIPDATAMASK"
        };

        public Attributes()
        {
            _attributes = new Dictionary<string, string>();
        }

        public void Clear()
        {
            _attributes.Clear();
        }

        /// <summary>
        /// Only spaces are trimmed, and only on write. Remove, TryGetValue and ContainsKey use the
        /// name exactly as given, so " Color " is stored as "Color" and must later be looked up as
        /// "Color".
        /// </summary>
        public void Change(string name, string value)
        {
            name = name.Trim(' ');
            // A name that is null before trimming throws at Trim, while a name that is empty or
            // all spaces is silently ignored.
            if (string.IsNullOrEmpty(name))
            {
                return;
            }

            _attributes[name] = value;
        }

        public void Remove(string name)
        {
            _attributes.Remove(name);
        }

        public bool TryGetValue(string attrName, out string attrValue)
        {
            return _attributes.TryGetValue(attrName, out attrValue);
        }

        public bool ContainsKey(string attrName)
        {
            return _attributes.ContainsKey(attrName);
        }

        public IList<string> GetAllAttributes()
        {
            return GetAttrsAsList(_attributes);
        }

        public static List<string> GetAttrsAsList(IDictionary<string, string> attrs)
        {
            return FdsChartUtilities.GenerateAttributeList(attrs).ToList();
        }

        /// <summary>
        /// A null list yields an empty dictionary. Otherwise the parsed pairs are copied into a new
        /// dictionary, so the caller owns the result.
        /// </summary>
        public static Dictionary<string, string> GetAttrsAsDictionary(IList<string> attrs)
        {
            var result = new Dictionary<string, string>();

            if (attrs == null)
            {
                return result;
            }

            return new Dictionary<string, string>(FdsChartUtilities.GenerateAttributeDictionary(attrs));
        }

        public static string GetAttrAsString(KeyValuePair<string, string> attr)
        {
            return FdsChartUtilities.GenerateAttributeString(attr.Key, attr.Value);
        }

        public static KeyValuePair<string, string> GetAttrAsPair(string attr)
        {
            return FdsChartUtilities.GenerateAttributePair(attr);
        }

        /// <summary>
        /// Beyond the fixed set, any name that starts with Y and contains REFERENCE also counts.
        /// For example, "yReference2" becomes "YREFERENCE2" and returns true, while "XREFERENCE"
        /// returns false.
        /// </summary>
        public static bool IsIcsAttr(string attr)
        {
            if (String.IsNullOrEmpty(attr))
            {
                return false;
            }

            bool b = false;
            string attrUpper = attr.ToUpper(System.Globalization.CultureInfo.InvariantCulture);

            if (_icsAttributes.Contains(attrUpper))
            {
                b = true;
            }

            if (attrUpper.StartsWith("Y") && attrUpper.Contains("REFERENCE"))
            {
                b = true;
            }

            return b;
        }
    }
}
