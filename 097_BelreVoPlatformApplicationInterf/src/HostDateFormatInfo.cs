/*
 * Holds one host date format as five strings meant for different consumers, compares them by
 * value, and formats a DateTime with the .NET string through an extension method. The constructor
 * rejects nulls, so equality and hashing never meet a null field. Both operators go through
 * Object.Equals to reach the typed Equals.
 */
using System;

namespace BelreVo.Platform.ApplicationInterface
{
    public sealed class HostDateFormatInfo : IEquatable<HostDateFormatInfo>
    {
        // The name exposed by the BelreVo data date format chooser control.
        private readonly String _name;

        // C style file format
        private readonly String _formatString;

        // Charting specific format string, adjusted for locale
        private readonly String _chartFormatString;

        // .Net format string for the chart axis lables for dynamic field plugin legacy code. 
        private readonly String _chartAxisString;

        // .NET Format String
        private readonly String _dotNetFormatString;

        /// <summary>
        /// A null argument throws ArgumentNullException naming that parameter; empty strings are
        /// accepted.
        /// </summary>
        internal HostDateFormatInfo(String name, String formatString, String chartFormatString, String chartAxisString, String dotNetFormatString)
        {
            if (name == null) throw new ArgumentNullException("name");
            if (formatString == null) throw new ArgumentNullException("formatString");
            if (chartFormatString == null) throw new ArgumentNullException("chartFormatString");
            if (chartAxisString == null) throw new ArgumentNullException("chartAxisString");
            if (dotNetFormatString == null) throw new ArgumentNullException("dotNetFormatString");

            _name = name;
            _formatString = formatString;
            _chartFormatString = chartFormatString;
            _chartAxisString = chartAxisString;
            _dotNetFormatString = dotNetFormatString;
        }

        public String Name { get { return _name; } }

        public String FormatString { get { return _formatString; } }

        public String ChartFormatString { get { return _chartFormatString; } }

        public String ChartAxisString { get { return _chartAxisString; } }

        public String DotNetFormatString { get { return _dotNetFormatString; } }

        public bool Equals(HostDateFormatInfo other)
        {
            // This uses the overloaded ==, which calls Object.Equals(other, null). That returns
            // false for a non-null other before it ever calls Equals, so there is no recursion.
            if (other == null)
                return false;

            // String == compares ordinally and case-sensitively, so formats that differ only in
            // case are unequal.
            return _name == other._name
                && _formatString == other._formatString
                && _dotNetFormatString == other._dotNetFormatString
                && _chartFormatString == other._chartFormatString
                && _chartAxisString == other._chartAxisString;
        }

        public override bool Equals(object other)
        {
            if (other == null)
                return false;
            // The class is sealed, so a matching runtime type guarantees the cast below succeeds;
            // any other type is unequal.
            if (GetType() != other.GetType())
                return false;

            return Equals((HostDateFormatInfo)other);
        }

        public override int GetHashCode()
        {
            // XOR of the five string hashes. Equal instances hash equally, but two instances whose
            // fields hold the same values in swapped places also collide.
            return _chartAxisString.GetHashCode() ^ _chartFormatString.GetHashCode() ^ _dotNetFormatString.GetHashCode() ^ _formatString.GetHashCode() ^ _name.GetHashCode();
        }

        public static bool operator ==(HostDateFormatInfo left, HostDateFormatInfo right)
        {
            // Object.Equals returns true for two nulls or the same reference and false when only
            // one side is null; otherwise it calls the overridden Equals.
            return Object.Equals(left, right);
        }

        public static bool operator !=(HostDateFormatInfo left, HostDateFormatInfo right)
        {
            return !Object.Equals(left, right);
        }
    }

    public static class DateFormatExtensions
    {
        /// <summary>
        /// dateTime.ToString(info) binds here because DateTime has no instance ToString that takes
        /// this type.
        /// </summary>
        public static String ToString(this DateTime dateTime, HostDateFormatInfo hostDateFormatInfo)
        {
            if (hostDateFormatInfo == null) throw new ArgumentNullException("hostDateFormatInfo");

            return dateTime.ToString(hostDateFormatInfo.DotNetFormatString);
        }
    }
}
