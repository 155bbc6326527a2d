namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class holds the definition for <see cref="FdsChartPropertyDefinition"/>s.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FdsChartDataSourceDefinition : IEquatable<FdsChartDataSourceDefinition>
    {
        /// <summary>
        /// Holds the id type for the value source..
        /// </summary>
        private readonly FdsChartPropertyIdType _id;

        /// <summary>
        /// Holds the custom id to be used, when no formula is given.
        /// </summary>
        private readonly string _customId;

        /// <summary>
        /// Holds the formula nor any configuration for the end of day mode.
        /// </summary>
        private readonly FdsChartPropertyPerModeDataSourceDefinition _endOfDayDefinition;

        /// <summary>
        /// Holds the formula or any configuration for the interday.
        /// </summary>
        private readonly FdsChartPropertyPerModeDataSourceDefinition _intradayDefintion;

        /// <summary>
        /// Gets a value indicating the <see cref="FdsChartPropertyIdType"/> of this value.
        /// </summary>
        public FdsChartPropertyIdType Id
        {
            // The id type tells whether the value comes from a formula or from the custom id.
            get { return _id; }
        }

        /// <summary>
        /// Gets the custom id of the property. If a plain text input should be used, this contains the plain text.
        /// </summary>
        public string CustomId
        {
            get { return _customId; }
        }

        /// <summary>
        /// Gets a value indicating the formula to be used for the end of day mode.
        /// </summary>
        public FdsChartPropertyPerModeDataSourceDefinition EndOfDayDefinition
        {
            get { return _endOfDayDefinition; }
        }

        /// <summary>
        /// Gets a value indicating the formula to be used for the intraday mode.
        /// </summary>
        public FdsChartPropertyPerModeDataSourceDefinition IntradayDefinition
        {
            get { return _intradayDefintion; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsChartDataSourceDefinition"/> using the provided values.
        /// </summary>
        /// <param name="id">The id is used to determine whether the forumla is a valid FQL formula or just some custom technical id.</param>
        /// <param name="customId">The value may be empty or a custom technical ID to drive the property.</param>
        /// <param name="endOfDay">The definition corresponds to the type of property in Overview and Full mode.</param>
        /// <param name="intraday">The definition corresponds to the type of property in 1D, 1W and 1M mode.</param>
        public FdsChartDataSourceDefinition(
            FdsChartPropertyIdType id, 
            string customId, 
            FdsChartPropertyPerModeDataSourceDefinition endOfDay, 
            FdsChartPropertyPerModeDataSourceDefinition intraday)
        {
            // customId must not be null because the hash calls GetHashCode on it; either mode
            // definition may be null.
            Contract.Requires(customId != null);

            _id = id;
            _customId = customId;
            _endOfDayDefinition = endOfDay;
            _intradayDefintion = intraday;
        }

        /// <summary>
        /// Creates a new enriched copy of this <see cref="FdsChartDataSourceDefinition"/>.
        /// </summary>
        /// <param name="id">The new id.</param>
        /// <param name="customId">The new custom id.</param>
        /// <param name="endOfDay">The new end of day definition.</param>
        /// <param name="intraday">The new intraday definition.</param>
        /// <returns>The new <see cref="FdsChartDataSourceDefinition"/>.</returns>
        public FdsChartDataSourceDefinition With(
            FdsChartPropertyIdType? id = null,
            string customId = null,
            FdsChartPropertyPerModeDataSourceDefinition endOfDay = null,
            FdsChartPropertyPerModeDataSourceDefinition intraday = null)
        {
            // A null argument keeps the current value, so With cannot clear a mode definition to
            // null.
            return new FdsChartDataSourceDefinition(
                id ?? _id,
                customId ?? _customId,
                endOfDay ?? _endOfDayDefinition,
                intraday ?? _intradayDefintion);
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

            return Equals(obj as FdsChartDataSourceDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // Null mode definitions are skipped, so a null and a missing mode add nothing to the
            // hash.
            int hash = _id.GetHashCode();
            hash = hash * 17 ^ _customId.GetHashCode();

            if (_endOfDayDefinition != null) {
                hash = hash * 17 ^ _endOfDayDefinition.GetHashCode();
            }

            if (_intradayDefintion != null) {
                hash = hash * 17 ^ _intradayDefintion.GetHashCode();
            }

            return hash;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(FdsChartDataSourceDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // The mode definitions are compared with their overloaded ==, which is value equality
            // and treats two nulls as equal.
            return
                _id == other._id && 
                _customId == other._customId && 
                _endOfDayDefinition == other._endOfDayDefinition &&
                _intradayDefintion == other._intradayDefintion;
        }

        /// <summary>Determines if two FdsChartDataSourceDefinitions are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(FdsChartDataSourceDefinition lhs, FdsChartDataSourceDefinition rhs)
        {
            // object.Equals handles nulls and then calls the overridden Equals, which avoids
            // recursing into this operator.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two FdsChartDataSourceDefinitions are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(FdsChartDataSourceDefinition lhs, FdsChartDataSourceDefinition rhs)
        {
            // This is always the exact negation of ==.
            return !object.Equals(lhs, rhs);
        }
    }
}
