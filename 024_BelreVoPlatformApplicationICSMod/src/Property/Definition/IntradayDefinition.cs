namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class captures the intraday values of a calculated property.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class IntradayDefinition : IEquatable<IntradayDefinition>
    {
        /// <summary>
        /// Holds the <see cref="TimeSalesDefinition"/> to be used for intraday values, optionally.
        /// </summary>
        private readonly TimeSalesDefinition _timeSalesDefinition;

        /// <summary>
        /// Holds the <see cref="RealTimeDefinition"/> used to find the most recent values.
        /// </summary>
        private readonly RealTimeDefinition _realTimeDefinition;

        /// <summary>
        /// Gets a value indicating the given <see cref="TimeSalesDefinition"/>.
        /// </summary>
        public TimeSalesDefinition TimeSalesDefinition
        {
            get { return _timeSalesDefinition; }
        }

        /// <summary>
        /// Gets a value indicating the given <see cref="RealTimeDefinition"/>.
        /// </summary>
        public RealTimeDefinition RealTimeDefinition
        {
            get { return _realTimeDefinition; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IntradayDefinition"/> class.
        /// </summary>
        /// <param name="realTimeDefinition">The real time definition to be used to retrieve the most recent value.</param>
        /// <param name="timeSalesDefinition">The optional time sales definition to calulate intraday values between the current and last two years.</param>
        public IntradayDefinition(RealTimeDefinition realTimeDefinition, TimeSalesDefinition timeSalesDefinition)
        {
            // A real time definition is required; time sales data is optional and may be null.
            Contract.Requires(realTimeDefinition != null);

            _realTimeDefinition = realTimeDefinition;
            _timeSalesDefinition = timeSalesDefinition;
        }

        /// <summary>Determines if this object is equal to another object.</summary>
        /// <param name="obj">The object to compare this object to.</param>
        /// <returns>True, if the objects are equal, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            return this.Equals(obj as IntradayDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // A null time sales definition is skipped, so it adds nothing to the hash.
            int hash = _realTimeDefinition.GetHashCode();

            if (_timeSalesDefinition != null)
            {
                hash = hash * 17 ^ _timeSalesDefinition.GetHashCode();
            }

            return hash;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(IntradayDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // Both parts use the overloaded ==, which compares by value and treats two nulls as
            // equal.
            return _realTimeDefinition == other._realTimeDefinition && _timeSalesDefinition == other._timeSalesDefinition;
        }

        /// <summary>Determines if two IntradayDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(IntradayDefinition lhs, IntradayDefinition rhs)
        {
            // object.Equals deals with nulls, so this operator never dereferences a null operand.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two IntradayDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(IntradayDefinition lhs, IntradayDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
