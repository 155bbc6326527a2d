/*
 * Describes time-and-sales fields: TimeSalesDataItemDefinition wraps one field name, and
 * TimeSalesDataItemDefinitions pairs an X and a Y field. Both are immutable and compare by value.
 * Each counts as valid only when its field names are non-empty, and each exposes a shared Empty
 * instance built from empty names.
 */
using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Utilities;

using Newtonsoft.Json;


namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    /// <summary>
    /// Container class for TimeSalesDataItemDefinition 
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class TimeSalesDataItemDefinitions : IEquatable<TimeSalesDataItemDefinitions>
    {
        [JsonProperty("X")]
        public readonly TimeSalesDataItemDefinition X;

        [JsonProperty("Y")]
        public readonly TimeSalesDataItemDefinition Y;

        [JsonConstructor]
        public TimeSalesDataItemDefinitions(
            [JsonProperty("X")] TimeSalesDataItemDefinition x,
            [JsonProperty("Y")] TimeSalesDataItemDefinition y)
        {
            Contract.Requires(x != null);
            Contract.Requires(y != null);

            X = x;
            Y = y;
        }

        /// <summary>
        /// Builds both wrappers from raw field names; a null name fails the inner contract, while
        /// empty names are allowed.
        /// </summary>
        public TimeSalesDataItemDefinitions(string xfield, string yfield) :
            this(new TimeSalesDataItemDefinition(xfield), new TimeSalesDataItemDefinition(yfield))
        {
        }

        /// <summary>
        /// Valid only when both field names are non-empty, so Empty is never valid.
        /// </summary>
        public bool IsValid { get { return X.IsValid && Y.IsValid; } }

        // An empty TimeSalesDataItemDefinitions used to instantiate TimeSalesDataDefinition. Hence needed for serailization
        private static TimeSalesDataItemDefinitions _empty = new TimeSalesDataItemDefinitions(string.Empty, string.Empty);
        public static TimeSalesDataItemDefinitions Empty { get { return _empty; } }

        #region override equals - implement IEquatable interface
        public override bool Equals(object obj)
        {
            return Equals(obj as TimeSalesDataItemDefinitions);
        }

        public bool Equals(TimeSalesDataItemDefinitions other)
        {
            if (other == null) return false;
            // Uses TimeSalesDataItemDefinition's overloaded ==, so X and Y are compared by field
            // name, not by reference.
            return X == other.X && Y == other.Y;
        }

        public override int GetHashCode()
        {
            // Example: X hash a and Y hash b give a*17 ^ b, so swapping X and Y generally changes
            // the hash, just as Equals treats them by position.
            return X.GetHashCode() * 17 ^ Y.GetHashCode();
        }

        public static bool operator ==(TimeSalesDataItemDefinitions lhs, TimeSalesDataItemDefinitions rhs)
        {
            return Equals(lhs, rhs);
        }

        public static bool operator !=(TimeSalesDataItemDefinitions lhs, TimeSalesDataItemDefinitions rhs)
        {
            return !Equals(lhs, rhs);
        }
        #endregion
    }

    [JsonObject(MemberSerialization.OptIn)]
    public sealed class TimeSalesDataItemDefinition : IEquatable<TimeSalesDataItemDefinition>
    {
        [JsonProperty("TimeSalesField")]
        readonly private string _timeSalesField;
        public string TimeSalesField { get { return _timeSalesField; } }

        [JsonConstructor]
        public TimeSalesDataItemDefinition([JsonProperty("TimeSalesField")] string timeSalesField)
        {
            // Null is refused but the empty string is allowed, which Empty relies on.
            Contract.Requires(timeSalesField != null);

            _timeSalesField = timeSalesField;
        }

        public TimeSalesDataItemDefinition With(string timeSalesField = null)
        {
            return new TimeSalesDataItemDefinition(timeSalesField ?? this.TimeSalesField);
        }

        /// <summary>
        /// Both an empty and a null name count as invalid.
        /// </summary>
        public bool IsValid { get { return !(string.IsNullOrEmpty(this.TimeSalesField)); } }

        // An empty TimeSalesDataItemDefinition used to instantiate TimeSalesDataDefinition. Hence needed for serailization
        private static TimeSalesDataItemDefinition _empty = new TimeSalesDataItemDefinition(string.Empty);
        public static TimeSalesDataItemDefinition Empty { get { return _empty; } }

        #region Override IEquatable interface methods for Value Comparison
        public override bool Equals(object obj)
        {
            return Equals(obj as TimeSalesDataItemDefinition);
        }

        public bool Equals(TimeSalesDataItemDefinition other)
        {
            if (other == null) return false;
            // String == compares ordinally and case-sensitively.
            return this.TimeSalesField == other.TimeSalesField;
        }

        public override int GetHashCode()
        {
            // Consistent with Equals; it relies on the non-null contract for TimeSalesField.
            return this.TimeSalesField.GetHashCode();
        }

        public static bool operator ==(TimeSalesDataItemDefinition lhs, TimeSalesDataItemDefinition rhs)
        {
            // Two nulls are equal and one null is not; otherwise the left side's Equals decides.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(TimeSalesDataItemDefinition lhs, TimeSalesDataItemDefinition rhs)
        {
            return !Equals(lhs, rhs);
        }
        #endregion
    }
}
