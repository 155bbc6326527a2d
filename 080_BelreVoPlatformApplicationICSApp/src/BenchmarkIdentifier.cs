using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Controls;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// Represents a single benchmark identifier, either static or dynamic.
    /// </summary>
    public sealed class BenchmarkIdentifier : IEquatable<BenchmarkIdentifier>
    {
        /// <summary>
        /// The value of the identifier.
        /// </summary>
        readonly string _Value;

        /// <summary>
        /// The type of the identifier.
        /// </summary>
        readonly BenchmarkIdentifierType _Type;

        /// <summary>
        /// Creates a dynamic benchmark identifier.
        /// </summary>
        /// <param name="id">
        /// The dynamic benchmark ID.
        /// </param>
        /// <returns>
        /// A dynamic <see cref="BenchmarkIdentifier"/>.
        /// </returns>
        public static BenchmarkIdentifier Dynamic(string id)
        {
            // GetHashCode calls _Value.GetHashCode, so a null value would make every hash lookup
            // throw. Rejecting it here keeps Value non-null for every instance.
            if (id == null)
            {
                throw new ArgumentNullException("id");
            }

            return new BenchmarkIdentifier(id, BenchmarkIdentifierType.Dynamic);
        }

        /// <summary>
        /// Creates a static benchmark identifier.
        /// </summary>
        /// <param name="id">
        /// The static benchmark ID.
        /// </param>
        /// <returns>
        /// A static <see cref="BenchmarkIdentifier"/>.
        /// </returns>
        public static BenchmarkIdentifier Static(string id)
        {
            // Same guard as Dynamic, because hashing and equality depend on a non-null value.
            if (id == null)
            {
                throw new ArgumentNullException("id");
            }

            return new BenchmarkIdentifier(id, BenchmarkIdentifierType.Static);
        }

        /// <summary>
        /// Gets the value of the identifier.
        /// </summary>
        public string Value
        {
            get { return _Value; }
        }

        /// <summary>
        /// Gets the type of the identifier.
        /// </summary>
        public BenchmarkIdentifierType Type
        {
            get { return _Type; }
        }

        /// <summary>
        /// The constructor is private, so only the two factories can create instances, and both
        /// reject a null value.
        /// </summary>
        private BenchmarkIdentifier(string value, BenchmarkIdentifierType type)
        {
            _Value = value;
            _Type = type;
        }

        public bool Equals(BenchmarkIdentifier other)
        {
            if (other == null)
            {
                return false;
            }

            // Both parts must match, so Static("A") and Dynamic("A") are different keys. The
            // string comparison is ordinal and case-sensitive.
            return _Value == other._Value && _Type == other._Type;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as BenchmarkIdentifier);
        }

        public override int GetHashCode()
        {
            // Equal instances always produce equal hashes because both parts of the equality check
            // feed the hash.
            return _Value.GetHashCode() ^ _Type.GetHashCode();
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            // Doubled braces are literal braces, so a static "ABC" prints as {[Static] ABC}.
            return string.Format("{{[{0}] {1}}}", _Type, _Value);
        }
    }
}
