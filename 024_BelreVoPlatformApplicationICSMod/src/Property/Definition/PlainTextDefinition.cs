namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class represents a <see cref="PlainTextDefinition"/> to initialize a non FQL based property.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class PlainTextDefinition : IInitialSourceDefinition, IEquatable<IInitialSourceDefinition>, IEquatable<PlainTextDefinition>
    {
        /// <summary>
        /// Holds the given plain text of this definition.
        /// </summary>
        private readonly string _plainText;

        /// <summary>
        /// Gets the text of this definition.
        /// </summary>
        public string PlainText
        {
            get { return _plainText; }
        }

        /// <summary>
        /// Initializes a new instance of the PlainTextDefinition class.
        /// </summary>
        /// <param name="plainText">The define plain text.</param>
        public PlainTextDefinition(string plainText)
        {
            // A null text is allowed; the hash and equality below both handle it.
            _plainText = plainText;
        }

        /// <summary>
        /// Gets the initial value of this definition.
        /// </summary>
        public string Formula
        {
            get { return PlainText; }
        }

        /// <summary>
        /// Creates a new instance of the <see cref="IInitialSourceDefinition"/> class enriched by the provided values.
        /// </summary>
        /// <param name="formula">The new formula to be used.</param>
        /// <returns>The new enriched instance of the <see cref="PlainTextDefinition"/> class.</returns>
        public IInitialSourceDefinition With(string formula)
        {
            // Promises the copy stays a PlainTextDefinition, which matches the type created below.
            Contract.Ensures(Contract.Result<IInitialSourceDefinition>().GetType() == this.GetType());

            return new PlainTextDefinition(formula);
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

            return this.Equals(obj as PlainTextDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // A null text hashes to 0, the same as no text.
            return _plainText != null ? _plainText.GetHashCode() : 0;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(PlainTextDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // String == treats two null texts as equal.
            return _plainText == other._plainText;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(IInitialSourceDefinition other)
        {
            // Goes through object equality, so definitions of another type never compare equal.
            return this.Equals((object)other);
        }

        /// <summary>Determines if two PlainTextDefinitions are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(PlainTextDefinition lhs, PlainTextDefinition rhs)
        {
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two PlainTextDefinitions are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(PlainTextDefinition lhs, PlainTextDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
