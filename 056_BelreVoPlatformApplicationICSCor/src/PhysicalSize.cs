/*
 * Holds an immutable width and height in a LengthUnit, with a flag for whether the aspect ratio is
 * locked. JSON opts in to the four private fields by name and rebuilds through the marked
 * constructor, so a deserialized size gets the same rounding as one built in code. Equality
 * compares all four fields, using reference equality for the unit. That works because LengthUnit
 * has only its three shared instances, and its converter returns them.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Core {
    using System.Diagnostics.Contracts;

    [JsonObject(MemberSerialization.OptIn)]
    public sealed class PhysicalSize: IEquatable<PhysicalSize> {
        [JsonProperty("Width")]
        private readonly decimal _width;
        [JsonProperty("Height")]
        private readonly decimal _height;
        [JsonProperty("Unit")]
        private readonly LengthUnit _unit;
        [JsonProperty("IsAspectRatioLocked")]
        private readonly bool _isAspectRatioLocked;

        public decimal Width {
            get {
                Contract.Ensures(Contract.Result<decimal>() >= 0.0m);
                return _width;
            }
        }

        public decimal Height {
            get {
                Contract.Ensures(Contract.Result<decimal>() >= 0.0m);
                return _height;
            }
        }

        public LengthUnit Unit {
            get {
                Contract.Ensures(Contract.Result<LengthUnit>() != null);
                return _unit;
            }
        }

        public bool IsAspectRatioLocked {
            get {
                return _isAspectRatioLocked;
            }
        }

        
        [JsonConstructor]
        public PhysicalSize(decimal width, decimal height, LengthUnit unit, bool isAspectRatioLocked) {
            Contract.Requires(width >= 0.0m);
            Contract.Requires(height >= 0.0m);
            Contract.Requires(unit != null);

            // Integral units round halves to even, so 10.5 pixels is stored as 10 and 11.5 as 12.
            _width = unit.IsIntegral ? Math.Round(width) : width;
            _height = unit.IsIntegral ? Math.Round(height) : height;
            _unit = unit;
            _isAspectRatioLocked = isAspectRatioLocked;
        }

        public bool Equals(PhysicalSize other) {
            if (other == null) {
                return false;
            }
            // Decimal equality ignores trailing zeros, so widths of 1.0 and 1.00 compare equal.
            return _width == other._width
                && _height == other._height
                && ReferenceEquals(_unit, other._unit)
                && _isAspectRatioLocked == other._isAspectRatioLocked;           
        }

        public override bool Equals(object obj) {
            return Equals(obj as PhysicalSize);
        }

        public override int GetHashCode() {
            // Hashing only the flag stays consistent with Equals, since equal sizes share the
            // flag, and yields at most two distinct hash codes.
            return _isAspectRatioLocked.GetHashCode();
        }

        public static bool operator ==(PhysicalSize lhs, PhysicalSize rhs) {
            // Object.Equals returns true for two nulls and false when only one is null; otherwise
            // it calls the Equals(object) override above.
            return Object.Equals(lhs, rhs);
        }

        public static bool operator !=(PhysicalSize lhs, PhysicalSize rhs) {
            return !Object.Equals(lhs, rhs);
        }

        public override string ToString() {
            Contract.Ensures(Contract.Result<string>() != null);
            // The 0.## format keeps at most two decimals and drops trailing zeros. Example: a
            // width of 10 and a height of 2.456 give "{10 x 2.46 ", then the unit's label, then
            // "}".
            return string.Format("{{{0:0.##} x {1:0.##} {2}}}", _width, _height, _unit.Label);
        }
    }
}
