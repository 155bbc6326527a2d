using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;

using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;


namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// Describes a value for a <see cref="CharmString" /> that uses the
    /// <see cref="StringFunction.GetReference" /> function.
    /// </summary>
    public sealed class DocumentReferenceValue : IEquatable<DocumentReferenceValue>
    {
        /// <summary>
        /// Backing store for the <see cref="RawValue" /> property.
        /// </summary>
        private readonly string _rawValue;

        /// <summary>
        /// Backing store for the <see cref="ResolvedValue" /> property.
        /// </summary>
        private readonly string _resolvedValue;

        /// <summary>
        /// Backing store for the <see cref="Description" /> property.
        /// </summary>
        private readonly string _description;

        /// <summary>
        /// Gets the entry in the reference set that should be used.
        /// </summary>
        public string RawValue
        {
            get { return _rawValue; }
        }

        /// <summary>
        /// Gets the value corresponding to the <see cref="RawValue" /> that was
        /// retrieved from the reference service.
        /// </summary>
        public string ResolvedValue
        {
            get { return _resolvedValue; }
        }

        /// <summary>
        /// Gets the description of the <see cref="ResolvedValue" />.
        /// </summary>
        public string Description
        {
            get { return _description; }
        }

        /// <summary>
        /// Initializes an instance of the <see cref="DocumentReferenceValue" />
        /// type.
        /// </summary>
        /// <param name="rawValue">
        /// The key used for the reference.
        /// </param>
        /// <param name="resolvedValue">
        /// The value from the remote service.
        /// </param>
        /// <param name="description">
        /// The description of the value.
        /// </param>
        public DocumentReferenceValue([NotNull] string rawValue,
                                      [NotNull] string resolvedValue,
                                      [NotNull] string description)
        {
            // The nulls are rejected because GetHashCode calls GetHashCode on every field without
            // checks.
            Contract.Requires(rawValue != null);
            Contract.Requires(resolvedValue != null);
            Contract.Requires(description != null);
            _rawValue = rawValue;
            _resolvedValue = resolvedValue;
            _description = description;
        }

        #region Object overloads

        /// <summary>
        /// Determines whether the specified <see cref="DocumentReferenceValue" />, is equal to this instance.
        /// </summary>
        /// <param name="other">The <see cref="DocumentReferenceValue" /> to compare with this instance.</param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="DocumentReferenceValue" /> is equal to this instance; otherwise,
        /// <c>false</c>.
        /// </returns>
        public bool Equals(DocumentReferenceValue other)
        {
            if (other == null)
            {
                return false;
            }
            // All three fields take part in equality, with ordinal comparison, so two values that
            // differ only in description are not equal.
            return _rawValue == other._rawValue
                   && _resolvedValue == other._resolvedValue
                   && _description == other._description;
        }

        /// <summary>
        /// Determines whether the specified <see cref="object" />, is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="object" /> to compare with this instance.</param>
        /// <returns>
        /// <c>true</c> if the specified <see cref="object" /> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            return Equals(other: obj as DocumentReferenceValue);
        }

        /// <summary>
        /// Gets the hash code.
        /// </summary>
        /// <returns>
        /// A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash
        /// table.
        /// </returns>
        public override int GetHashCode()
        {
            int hash = 0;
            unchecked
            {
                // With a multiplier of 17, starting from 0: the hash is raw*289 + resolved*17 +
                // description. Overflow wraps under unchecked, and field order changes the result.
                hash = (hash * 17) + _rawValue.GetHashCode();
                hash = (hash * 17) + _resolvedValue.GetHashCode();
                hash = (hash * 17) + _description.GetHashCode();
                return hash;
            }
        }
        #endregion
    }
}
