namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

    /// <summary>
    /// This class captures the real time configuration for a calculated property.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class RealTimeDefinition : IEquatable<RealTimeDefinition>
    {
        /// <summary>
        /// Holds the name of the field used to retrieve the most recent values via the real time service.
        /// </summary>
        private readonly string _fieldName;

        /// <summary>
        /// Holds the used bin stratetgy used to write the new values back to the server.
        /// </summary>
        private readonly BinStrategy _binStrategy;

        /// <summary>
        /// Gets a value indicating the name of the field to be read for the real time data.
        /// </summary>
        public string FieldName
        {
            get { return _fieldName; }
        }

        /// <summary>
        /// Gets the bin strategy to be used to write the new values back to the server.
        /// </summary>
        public BinStrategy BinStrategy
        {
            get { return _binStrategy; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RealTimeDefinition"/> class.
        /// </summary>
        /// <param name="fieldName">The name of the field to retrieve the real time values.</param>
        /// <param name="binStrategy">The bin strategy used to write the new values back to the server.</param>
        public RealTimeDefinition(string fieldName, BinStrategy binStrategy)
        {
            // The field name must not be empty; the hash relies on it being non-null.
            Contract.Requires(!string.IsNullOrEmpty(fieldName));

            _fieldName = fieldName;
            _binStrategy = binStrategy;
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

            return this.Equals(obj as RealTimeDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            return _fieldName.GetHashCode() * 17 ^ _binStrategy.GetHashCode();
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(RealTimeDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // Both the field and the bin strategy must match, just as both feed into the hash.
            return _binStrategy == other._binStrategy && _fieldName == other._fieldName;
        }

        /// <summary>Determines if two RealTimeDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(RealTimeDefinition lhs, RealTimeDefinition rhs)
        {
            // object.Equals handles null operands and then defers to the typed Equals.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two RealTimeDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(RealTimeDefinition lhs, RealTimeDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
