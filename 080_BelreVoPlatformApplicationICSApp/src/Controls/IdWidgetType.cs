/*
 * An enumeration-like class of widget kinds, each with a display name and an id. Equality and
 * hashing use only the id. A nested TypeConverter maps names to instances case-insensitively and
 * instances back to names, so XAML and other string sources can set these values.
 */
namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    using System;
    using System.ComponentModel;
    using System.Globalization;
    using System.Linq;

    [TypeConverter(typeof(IdWidgetType.Converter))]
    public sealed class IdWidgetType : IEquatable<IdWidgetType>
    {
        private IdWidgetType(string name, string id)
        {
            this.Name = name;
            this.Id = id;
        }

        /// <summary>
        /// Each call builds a new instance, so two uses are different objects. Comparisons must go
        /// through Equals or ==, never reference identity.
        /// </summary>
        public static IdWidgetType Standard
        {
            get { return new IdWidgetType("Standard", string.Empty); }
        }

        public static IdWidgetType Comparison
        {
            get { return new IdWidgetType("Comparison", "WIDGET_TYPE_COMPARISON"); }
        }

        public static IdWidgetType Relative
        {
            get { return new IdWidgetType("Relative", "WIDGET_TYPE_RELATIVE"); }
        }

        public static IdWidgetType ScriptBuilder
        {
            get { return new IdWidgetType("Script Builder", "WIDGET_TYPE_SCRIPT_BUILDER"); }
        }
        /// <summary>
        /// Name is the display and conversion text, and Id is the identity used for equality.
        /// </summary>
        internal string Name { get; private set; }
        internal string Id { get; private set; }

        public override string ToString()
        {
            string retValue = this.Name;
            System.Diagnostics.Contracts.Contract.Ensures(retValue != null);
            return retValue;
        }

        public bool Equals(IdWidgetType other)
        {
            if ((object) other == null)
            {
                return false;
            }

            // Ordinal comparison of Id only; Name is ignored. Comparison equals Comparison even
            // though they are separate objects.
            return string.Equals(this.Id, other.Id, StringComparison.Ordinal);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as IdWidgetType);
        }

        /// <summary>
        /// Built from Id alone so that it stays consistent with Equals.
        /// </summary>
        public override int GetHashCode()
        {
            return this.Id.GetHashCode();
        }

        /// <summary>
        /// object.Equals returns true for two nulls and false when exactly one is null. Otherwise
        /// it calls the overridden Equals.
        /// </summary>
        public static bool operator ==(IdWidgetType lhs, IdWidgetType rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(IdWidgetType lhs, IdWidgetType rhs)
        {
            return !object.Equals(lhs, rhs);
        }

        /// <summary>
        /// Lets XAML attributes such as "relative" or "Script Builder" become instances.
        /// </summary>
        private class Converter : TypeConverter
        {
            public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
            {
                if (sourceType == typeof(string))
                {
                    return true;
                }

                return base.CanConvertFrom(context, sourceType);
            }

            public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
            {
                if (value is string)
                {
                    var stringValue = (string) value;

                    // Matches on Name, ignoring case. For example, "script builder" yields
                    // ScriptBuilder, but "ScriptBuilder" with no space matches nothing.
                    IdWidgetType converted = new[]
                        {
                            IdWidgetType.Standard,
                            IdWidgetType.Relative,
                            IdWidgetType.Comparison,
                            IdWidgetType.ScriptBuilder
                        }.FirstOrDefault(t => string.Equals(t.Name, stringValue, StringComparison.InvariantCultureIgnoreCase));

                    if (converted != null)
                    {
                        return converted;
                    }
                }

                // Reached for unmatched strings and non-strings. The base implementation throws
                // NotSupportedException.
                return base.ConvertFrom(context, culture, value);
            }

            public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
            {
                if (destinationType == typeof(string))
                {
                    return true;
                }

                return base.CanConvertTo(context, destinationType);
            }

            public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
            {
                if (destinationType == typeof(string))
                {
                    // The cast assumes value is an IdWidgetType. The result is the Name, so it
                    // converts back through ConvertFrom.
                    return ((IdWidgetType) value).Name;
                }

                return base.ConvertTo(context, culture, value, destinationType);
            }
        }
    }
}
