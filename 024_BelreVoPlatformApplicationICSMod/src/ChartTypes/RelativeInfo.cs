/*
 * Holds one relative-value setting for a chart: a calculation type paired with a ticker. Instances
 * come only from the static factories or from With, and both properties have private setters, so a
 * value does not change after creation. GetCalcMethod turns the type into a calculation keyword,
 * and ParseRelativeValueType turns an XML name back into a type through each member's
 * XMLNameAttribute. Equality and hashing compare the type and the ticker.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using System;
using System.Diagnostics.Contracts;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
    public class RelativeInfo : IEquatable<RelativeInfo>
    {
        /// <summary>
        /// Private, so callers must go through the factories or With to get an instance.
        /// </summary>
        RelativeInfo()
        {
        }

        public string GetCalcMethod()
        {
            switch(ValueType)
            {
                case RelativeValueType.UseIndexValueAndDate:
                    return "NORMAL";
                case RelativeValueType.DivideByBenchmark:
                    return "DIVIDE";
                case RelativeValueType.SubtractbyBenchmark:
                    return "SUBTRACT";
                // Any value outside the three named cases, such as an integer cast to the enum,
                // yields an empty string.
                default:
                    return string.Empty;
            }
        }

        public static RelativeInfo UseIndex(string ticker)
        {
            return new RelativeInfo()
            {
                ValueType = RelativeValueType.UseIndexValueAndDate,
                CustomTicker = ticker,
            };
        }

        public static RelativeInfo DivideByBenchmark(string ticker)
        {
            return new RelativeInfo()
            {
                ValueType = RelativeValueType.DivideByBenchmark,
                CustomTicker = ticker,
            };
        }

        public static RelativeInfo SubtractBenchmark(string ticker)
        {
            return new RelativeInfo()
            {
                ValueType = RelativeValueType.SubtractbyBenchmark,
                CustomTicker = ticker,
            };
        }

        /// <summary>
        /// Scans the enum members in order and compares xmlName with each member's attribute Name
        /// by case-sensitive string equality, so the first match wins; a name that matches none
        /// throws InvalidOperationException.
        /// </summary>
        public static RelativeValueType ParseRelativeValueType(string xmlName)
        {
            foreach(RelativeValueType type in EnumExtensionMethods.EnumAsEnumerable<RelativeValueType>(typeof(RelativeValueType)))
            {
                if(xmlName == type.GetAttribute<XMLNameAttribute>().Name)
                {
                    return type;
                }
            }

            throw new InvalidOperationException("RelativeValueType type not recognized");
        }

        public RelativeValueType ValueType { get; private set; }

        public string CustomTicker { get; private set; }

        public override bool Equals(Object other)
        {
            if (other == null)
            {
                return false;
            }

            if (this == other)
            {
                return true;
            }

            if (GetType() != other.GetType())
            {
                return false;
            }

            // The type check above guarantees this cast succeeds, so a subclass instance never
            // compares equal to a base instance.
            return Equals((RelativeInfo)other);
        }

        public bool Equals(RelativeInfo other)
        {
            return (ValueType == other.ValueType &&
                    CustomTicker == other.CustomTicker);
        }

        /// <summary>
        /// XORs the two hashes, with a null ticker contributing 0, so pairs that Equals treats as
        /// equal always get the same hash.
        /// </summary>
        public override int GetHashCode()
        {
            return ValueType.GetHashCode() ^
                   (CustomTicker == null ? 0 : CustomTicker.GetHashCode());
        }

        /// <summary>
        /// Builds a new instance and leaves this one untouched. A null argument keeps the current
        /// value, so With cannot clear CustomTicker; for example x.With(customTicker: "ABC") keeps
        /// x.ValueType and replaces only the ticker.
        /// </summary>
        public RelativeInfo With(RelativeValueType? valueType = null, string customTicker = null)
        {
            var relativeInfo = new RelativeInfo();
            relativeInfo.ValueType = valueType ?? ValueType;
            relativeInfo.CustomTicker = customTicker ?? CustomTicker;
            return relativeInfo;
        }
    }
}
