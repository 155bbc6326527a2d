/*
 * Immutable value that pairs a decimal precision with an on/off flag. It has value equality over
 * both fields, so instances compare and hash by content. Both Equals overloads check for null and
 * reference identity first. The object overload also requires the exact runtime type before
 * delegating to the typed one.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public sealed class ToggleDecimalPrecision : IEquatable<ToggleDecimalPrecision>
    {
        public ToggleDecimalPrecision(DecimalPrecision decimalPrecision, bool isEnabled)
        {
            // The contract requires a non-null precision because Equals and GetHashCode
            // dereference it without checking.
            System.Diagnostics.Contracts.Contract.Requires(decimalPrecision != null);

            _decimalPrecision = decimalPrecision;
            _isEnabled = isEnabled;
        }

        public DecimalPrecision DecimalPrecision { get { return _decimalPrecision; } }

        public bool IsEnabled { get { return _isEnabled; } }

        #region Object Overrides

        public override bool Equals(object obj)
        {
            // If parameter is null return false.
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // The check compares exact types; since the class is sealed, any instance of it
            // passes.
            if (obj.GetType() != typeof(ToggleDecimalPrecision))
            {
                return false;
            }

            return this.Equals(obj as ToggleDecimalPrecision);
        }

        #endregion Object Overrides

        #region IEquatable<T> Members

        public bool Equals(ToggleDecimalPrecision other)
        {
            // If parameter is null return false.
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // The precision part is compared through DecimalPrecision's own Equals, and the flag
            // is compared only when the precisions match.
            if (DecimalPrecision.Equals(other.DecimalPrecision))
            {
                return IsEnabled.Equals(other.IsEnabled);
            }
            return false;
        }

        #endregion IEquatable<T> Members

        public override int GetHashCode()
        {
            // Mixes the flag hash and then the precision hash with multiplier 31, so field order
            // affects the result. Equal instances have equal fields and therefore equal hashes,
            // which keeps the type usable as a dictionary key.
            return ((17 * 31) + _isEnabled.GetHashCode()) * 31 + _decimalPrecision.GetHashCode();
        }

        #region Fields

        private readonly DecimalPrecision _decimalPrecision;
        private readonly bool _isEnabled;
        #endregion Fields
    }
}
