namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class represents the definition of a time sales value.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class TimeSalesDefinition : IEquatable<TimeSalesDefinition>
    {
        /// <summary>
        /// Holds the name of the field to be used to retrieve the data.
        /// </summary>
        private readonly string _fieldName;

        /// <summary>
        /// Gets the name of the field, to be used to retrieve the data.
        /// </summary>
        public string FieldName
        {
            get { return _fieldName; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TimeSalesDefinition"/> class with the given fieldname.
        /// </summary>
        /// <param name="fieldName">The name of the field used to retrieve the time sales data.</param>
        public TimeSalesDefinition(string fieldName)
        {
            // The field name must not be empty, since it is hashed and compared.
            Contract.Requires(!string.IsNullOrEmpty(fieldName));

            _fieldName = fieldName;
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

            return this.Equals(obj as TimeSalesDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // The field name alone decides both the hash and equality.
            return _fieldName.GetHashCode();
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(TimeSalesDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            return _fieldName == other._fieldName;
        }

        /// <summary>Determines if two TimeSalesDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(TimeSalesDefinition lhs, TimeSalesDefinition rhs)
        {
            // object.Equals handles null operands.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two TimeSalesDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(TimeSalesDefinition lhs, TimeSalesDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
