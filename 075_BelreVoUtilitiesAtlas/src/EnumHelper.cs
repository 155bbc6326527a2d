/*
 * Converts enums to display text and back: a value's Description text, or its name when it has
 * none, and a case-insensitive parse that falls back to default(TEnum).
 */
using System;
using System.ComponentModel;

namespace BelreVo.Utilities.Atlas
{
    public static class EnumHelper
    {
        public static string GetEnumDescription(Enum value)
        {
            // A value with no matching field, e.g. combined flags, leaves fi null, so ToString()
            // is returned.
            var fi = value.GetType().GetField(value.ToString());
            var attributes = fi?.GetCustomAttributes(typeof(DescriptionAttribute), false) as DescriptionAttribute[];

            return attributes == null || attributes.Length == 0 ? value.ToString() : attributes[0].Description;
        }

        public static TEnum EnumFromString<TEnum>(string enumValueName) where TEnum: struct
        {
            return Enum.TryParse(enumValueName, true, out TEnum enumValue) ? enumValue : new TEnum();
        }
    }
}
