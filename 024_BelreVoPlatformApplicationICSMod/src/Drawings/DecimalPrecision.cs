/*
 * Describes how many decimal places to show, either as an automatic choice or as a defined count,
 * through two sealed subclasses created by the static factories. Instances are immutable and
 * compare by value: precision, automatic flag and concrete type.
 */
using System;
using System.Diagnostics.Contracts;
using System.Globalization;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public abstract class DecimalPrecision : IEquatable<DecimalPrecision>
    {
        public int Precision
        {
            get { return _precision; }
        }

        public bool IsAutomatic
        {
            get { return _isAutomatic; }
        }

        protected DecimalPrecision(int precision, bool isAutomatic)
        {
            // Negative counts break the contract; zero is allowed.
            Contract.Requires(precision >= 0);
            _precision = precision;
            _isAutomatic = isAutomatic;
        }

        public static DecimalPrecision CreateAutomaticPrecision()
        {
            return new AutomaticDecimalPrecision();
        }

        public static DecimalPrecision CreateDefinedPrecision(int decimalPrecision)
        {
            return new DefinedDecimalPrecision(decimalPrecision);
        }

        /// <summary>
        /// Objects of different runtime types are never equal here, even when their fields match.
        /// </summary>
        public override bool Equals(object other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (other.GetType() != GetType())
            {
                return false;
            }

            return Equals((DecimalPrecision)other);
        }

        public bool Equals(DecimalPrecision other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Automatic and defined instances always differ here because the flag differs; e.g.
            // AutomaticDecimalPrecision(2) and DefinedDecimalPrecision(2) are unequal.
            return _precision == other._precision && _isAutomatic.Equals(other._isAutomatic);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Unchecked lets the multiplication wrap on overflow; e.g. defined 3 gives 1191 ^
                // 0 = 1191, and automatic 2 gives 794 ^ 1 = 795.
                return (_precision * 397) ^ _isAutomatic.GetHashCode();
            }
        }

        public static bool operator ==(DecimalPrecision left, DecimalPrecision right)
        {
            // Static object.Equals handles null on either side before calling the virtual Equals.
            return Equals(left, right);
        }

        public static bool operator !=(DecimalPrecision left, DecimalPrecision right)
        {
            return !Equals(left, right);
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);

            string result;
            // The automatic case prints Auto regardless of the stored count; a defined 3 prints 3
            // in the invariant culture.
            if (IsAutomatic)
            {
                result = "Auto";
            }
            else
            {
                result = _precision.ToString(CultureInfo.InvariantCulture);
            }

            return result;
        }

        private readonly int _precision;
        private readonly bool _isAutomatic;
    }

    public sealed class AutomaticDecimalPrecision : DecimalPrecision
    {
        /// <summary>
        /// With no argument, the automatic precision is 2.
        /// </summary>
        public AutomaticDecimalPrecision(int automaticPrecision = 2)
            : base(automaticPrecision, true)
        {
        }
    }

    public sealed class DefinedDecimalPrecision : DecimalPrecision
    {
        public DefinedDecimalPrecision(int decimalPrecision)
            : base(decimalPrecision, false)
        {
        }
    }
}
